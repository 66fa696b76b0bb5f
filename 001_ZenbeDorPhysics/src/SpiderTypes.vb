Imports System.Numerics

''' <summary>
''' Explicit values fix the integer behind each regime, so reordering members won't change casts
''' or stored numbers.
''' </summary>
Public Enum SpiderRegime
    Standard = 0          ' Type 2.1
    ModerateInversion = 1 ' Type 2.2
    StrongInversion = 2   ' Type 2.3
End Enum

''' <summary>
''' Members take implicit values 0 through 4 in declaration order, so inserting one shifts those
''' after it. Default is bracketed because it is a keyword.
''' </summary>
Public Enum SpiderExample
    [Default]
    COMSOLRubber7
    Woofer10
    Subwoofer12
    Midrange3
End Enum

''' <summary>
''' As a structure it is copied on assignment; IsValid starts False and ErrorMsg Nothing until
''' set.
''' </summary>
Public Structure TriRadiusGeometry
    Public C1x, C1y, C2x, C2y, C3x, C3y As Double
    Public J1x, J1y, J2x, J2y As Double
    Public R1, R3 As Double
    Public Theta_inner, Theta_crown, Theta_outer As Double
    Public IsValid As Boolean
    Public ErrorMsg As String
End Structure
