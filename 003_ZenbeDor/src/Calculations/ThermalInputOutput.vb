Namespace Calculations
''' <summary>
''' Holds the inputs for one thermal calculation; any property without an initializer starts at
''' zero, so each dimension stays 0 until it is assigned, while the material and basket values come
''' with defaults.
''' </summary>
Public Class ThermalInputs
    ''' <summary>
    ''' Nullable, so it stays Nothing until set, whereas the plain Double voltage below starts at 0;
    ''' this lets an unset wattage be told apart from a wattage of zero.
    ''' </summary>
    Public Property InputWatts As Double?        ' User Input
    Public Property InputVoltage_Vrms As Double   ' User Input
    Public Property Re_Cold_Ohm As Double        ' User Input / Temperature Corrected

    Public Property Alpha As Double = 0.00393
    Public Property T_Ambient_C As Double = 25

    Public Property VCID_m As Double             ' User Input
    Public Property CoilHeight_m As Double       ' User Input
    Public Property WindingBuild_m As Double     ' User Input
    Public Property FormerThickness_m As Double  ' User Input
    Public Property GapHeight_m As Double        ' User Input
    Public Property MagnetOD_m As Double         ' User Input
    Public Property MagnetID_m As Double         ' User Input
    Public Property MagnetThickness_m As Double  ' User Input
    Public Property BackplateOD_m As Double      ' User Input
    Public Property BackplateThickness_m As Double    ' User Input
    Public Property PoleOD_m As Double
    Public Property FrontplateOD_m As Double     ' User Input
    Public Property FrontplateID_m As Double     ' User Input
    Public Property FrontplateThickness_m As Double   ' User Input
    Public Property BasketOD_m As Double         ' User Input
    Public Property BasketHeight_m As Double     ' User Input
    ''' <summary>
    ''' With both defaults left in place, mass times specific heat gives 0.25 kg × 500 J/kg/K = 125
    ''' J/K.
    ''' </summary>
    Public Property BasketMass_kg As Double = 0.25               ' User Input
    Public Property cp_basket_JkgK As Double = 500    ' User Input
    Public Property Wire_Diameter_m As Double    ' User Input
    Public Property Wire_OhmPerM As Double       ' User Input
    Public Property k_former_WmK As Double = 0.12 ' Coil Former Thermal Conductivty (W/mK) (User Input / Database)
    Public Property cp_former_JkgK As Double = 1090 ' Coil Former Specific Heat Capacity (J/kg/K) (User Input / Database)
    Public Property rho_former_kgm3 As Double = 1420 ' Coil Former Density (kg/m^3)(Used to calculate mass of former) (User Input / Database)
    Public Property k_magnet_WmK As Double = 8.5           ' User Input / Database
    Public Property cp_magnet_JkgK As Double = 460         ' User Input / Database
    Public Property rho_magnet_kgm3 As Double = 7500       ' User Input / Database
    Public Property Magnet_KneeTemp_C As Double = 120    ' User Input / Database
    Public Property k_steel_WmK As Double = 51.9           ' User Input / Database
    Public Property cp_steel_JkgK As Double = 486
    Public Property rho_steel_kgm3 As Double = 7870          ' User Input / Database
    ''' <summary>
    ''' Nullable, so leaving it as Nothing is distinguishable from supplying an explicit value,
    ''' including zero.
    ''' </summary>
    Public Property R_basket_ambient_Override_KW As Double?   'User Input
    ''' <summary>
    ''' Starts at 0.0, unlike the material defaults above, so it stays zero until a caller assigns
    ''' it.
    ''' </summary>
    Public Property CoilMass_kg As Double = 0.0

End Class

''' <summary>
''' Holds the outputs of one thermal calculation; every numeric property starts at zero and both
''' flags start False until assigned.
''' </summary>
Public Class ThermalResults
    '------------------------------------------
    Public Property T_Coil As Double

    Public Property T_Former As Double
    Public Property T_GapAir As Double
    Public Property T_Magnet As Double
    Public Property T_Backplate As Double
    Public Property T_Frontplate As Double
    Public Property T_Basket As Double
    Public Property T_Ambient As Double
    ''' <summary>
    ''' New Double(6) gives the upper bound, not the length, so the array has seven elements at
    ''' indices 0 to 6, all zero; each instance gets its own array.
    ''' </summary>
    Public Property T_Nodes As Double() = New Double(6) {}

    '------------------------------------------
    Public Property PowerInput_W As Double
    Public Property Re_Hot_Ohm As Double
    Public Property Re_Cold_Ohm As Double
    Public Property PowerCompression_dB As Double

    '-------------------------------------------
    Public Property Rtv_KW As Double
    Public Property Ctv_JK As Double
    Public Property Rtm_KW As Double
    Public Property Ctm_JK As Double

    ''' <summary>
    ''' With resistances in K/W and capacitances in J/K, their product is in seconds, for example 2
    ''' K/W × 10 J/K = 20 s.
    ''' </summary>
    Public Property TauV_s As Double
    Public Property TauM_s As Double
    Public Property R0_Total_KW As Double
    Public Property Tau_Short_s As Double
    Public Property Tau_Long_s As Double

    Public Property DemageMargin_K As Double
    Public Property DemageRisk As Boolean

    '------------------------------------------
    Public Property R_CoilToFormer_KW As Double
    Public Property R_FormerToGap_KW As Double
    Public Property R_FormerToBP_KW As Double
    Public Property R_GapToMagnet_KW As Double
    Public Property R_GapToFP_KW As Double
    Public Property R_MagnetToBP_KW As Double
    Public Property R_BPToBasket_KW As Double
    Public Property R_FPToBasket_KW As Double
    Public Property R_BasketToAmbient_KW As Double


    '------------------------------------------
    Public Property ConvergedIterations As Integer
    ''' <summary>
    ''' False on a new instance, so a result that was never filled in reads as not converged.
    ''' </summary>
    Public Property Converged As Boolean
    ''' <summary>
    ''' Starts as an empty string rather than Nothing, so checking its length on a new instance
    ''' needs no null test.
    ''' </summary>
    Public Property ErrorMessage As String = String.Empty
End Class
End Namespace
