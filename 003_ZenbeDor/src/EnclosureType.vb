Imports System
Imports System.Windows
Imports System.Windows.Controls
Imports Microsoft.Win32
Imports System.Printing
Imports System.Runtime
Imports ZenbeDor.Physics
Imports FenneLio.Data
Imports FenneLio.Data.Units
Imports FenneLio.Data.Filters
Imports FenneLio.Data.Speaker


' Kept outside the control (a UserControl), so the file formats and calculations reach it without WPF.

#Region " Class Variables "

    ''' <summary>
    ''' Lists the twelve enclosure kinds the control offers, numbered implicitly from zero in
    ''' declaration order, so reordering members changes their underlying integer values.
    ''' </summary>
    Public Enum EnclosureType

        ''' <summary>
        ''' Being value zero, this is the default for any unassigned EnclosureType variable or
        ''' field.
        ''' </summary>
        InfiniteBaffle
        [Sealed]
        Vented
        PassiveRadiator
        Bandpass1Vent
        Bandpass2Vents
        SealedActiveEQ
        HighBL
        CurrentOptBW
        TransmissionLine
        TappedHorn
        AugmentedPR

    End Enum

#End Region
