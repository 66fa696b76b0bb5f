Imports System.Windows
Imports FenneLio.Data.Models
Imports ZenbeDor.Physics

Partial Public Class EdgeDesignControl
    Inherits System.Windows.Controls.UserControl

    ' ══════════════════════════════════════════
    '  FENNELIO SWEEP → FEA v3.0 DATA CLASS
    ' ══════════════════════════════════════════
    '
    '  Rempli par EdgeDesignControl depuis l'état UI courant,
    '  passé à FeaWizardWindow via CurrentFeedData.
    '
    Public Class EdgeFeedData
        ''' <summary>
        ''' Valid starts at False, so a freshly created instance reports itself as not usable until
        ''' code sets it. The numeric fields start at 0.
        ''' </summary>
        Public Valid As Boolean = False  ' True si conditions FEA remplies
        ''' <summary>
        ''' These are public fields, not properties. WPF data binding resolves only properties, so
        ''' the fields cannot be bound directly and have to be read or copied by code.
        ''' </summary>
        Public DiaphragmMassG As Double = 0  ' M_diaphragm en g
        Public DustCapMassG   As Double = 0  ' M_cap en g (0 si pas de cap)
        Public FoHz           As Double = 0  ' Fo iso-piston en Hz
        Public SurroundFamily As String = ""
        Public ConeClass      As String = ""
        Public DustCapClass   As String = ""  ' vide = pas de cap
    End Class

    ''' <summary>
    ''' AsmSections is Private and nested, so only EdgeDesignControl code can create or read it. It
    ''' keeps cross-section outlines as Point lists together with the dimensions and flags that go
    ''' with them.
    ''' </summary>
    Private Class AsmSections
        Public EdgeParameters As EdgeParams
        ''' <summary>
        ''' Thanks to their New initializers, ConeCl, CapCl, SurrCl, SurrS and SurrRest are empty
        ''' lists rather than Nothing when an instance is created.
        ''' </summary>
        Public ConeCl As New List(Of Point)          ' coordonnées DÉJÀ locales (voir ComputeAssemblySections)
        Public CapCl  As New List(Of Point)
        ''' <summary>
        ''' CapBackCl starts as Nothing, unlike the other outline lists. Reading its Count or
        ''' enumerating it without a Nothing check throws a NullReferenceException.
        ''' </summary>
        Public CapBackCl As List(Of Point) = Nothing  ' profil dust back (axe-symétrique)
        Public SurrCl As New List(Of Point)
        Public SurrS  As New List(Of Double)
        Public SurrRest As New List(Of Point)
        ''' <summary>
        ''' LipCount and LipCountRest share one declaration as Integer and both start at 0.
        ''' </summary>
        Public LipCount, LipCountRest As Integer
        ''' <summary>
        ''' NSmRest starts at 60, while the other Integer fields start at 0.
        ''' </summary>
        Public NSmRest As Integer = 60
        ''' <summary>
        ''' FeaSucceeded starts at False until code assigns it.
        ''' </summary>
        Public FeaSucceeded As Boolean
        ''' <summary>
        ''' SScale starts at 1, whereas every Double field on the line below starts at 0.
        ''' </summary>
        Public SScale As Double = 1
        ''' <summary>
        ''' This one statement declares nine Double fields. All of them start at 0 until code
        ''' assigns them.
        ''' </summary>
        Public ConeOD, VoiceCoilInnerDiameter, Depth, ConeT, NeckH, DustDia, DustH, DustT, BackT As Double
        Public RDust As Double
        ''' <summary>
        ''' DProf is an Integer and Sandwich a Boolean. They start at 0 and False.
        ''' </summary>
        Public DProf As Integer
        Public Sandwich As Boolean
        Public HighPassPoint As Double
    End Class

    ''' <summary>
    ''' AsmMasses is Private and nested, so it is used only inside EdgeDesignControl. Every field is
    ''' a Double that starts at 0, so a mass that is never filled in reads as zero rather than
    ''' failing.
    ''' </summary>
    Private Class AsmMasses
        Public MCone, MDust, MRoll, InnerLipMass, MLipOut, MSurr, VoiceCoilMass, MDiaphragm As Double
        ''' <summary>
        ''' FoHz is kept in its own declaration, apart from the mass fields, and also starts at 0.
        ''' </summary>
        Public FoHz As Double
    End Class

End Class
