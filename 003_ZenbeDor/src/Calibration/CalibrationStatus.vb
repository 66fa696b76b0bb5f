Namespace Calibration
''' <summary>
''' Pending is zero, so an unset status reads as Pending.
''' </summary>
Public Enum CalibrationStatus
    Pending
    Running
    Success
    Failed_GeometryInvalid
    Failed_BHNonConvergence
    Failed_FEMMError
    Failed_Other
    Cancelled
End Enum
End Namespace
