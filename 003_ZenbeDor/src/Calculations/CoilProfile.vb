Namespace Calculations
''' <summary>
''' Uniform has value zero, so an unset CoilProfile reads as Uniform.
''' </summary>
Public Enum CoilProfile
    Uniform
    EdgeLoaded
    CentreLoaded
End Enum
End Namespace
