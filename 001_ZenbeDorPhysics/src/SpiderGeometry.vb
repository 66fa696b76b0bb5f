Partial Public Class SpiderGeometry
    ''' <summary>
    ''' Private constants shared by every part of the partial SpiderGeometry class; being Const,
    ''' they cannot change at run time.
    ''' </summary>
    Private Const KMS_DATA_MAX_DIST As Double = 2.5
    Private Const SNAP_SOFT_FRAC As Double = 0.15
    Private Const HUMP_BAD_FRAC As Double = 0.1
    ''' <summary>
    ''' Set five times smaller than HUMP_BAD_FRAC: 0.02 versus 0.1.
    ''' </summary>
    Private Const HUMP_CAUTION_FRAC As Double = 0.02
    Private Const BASIN_CAUTION_FRAC As Double = 0.1

End Class
