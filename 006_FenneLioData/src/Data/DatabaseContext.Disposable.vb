Namespace Data
Partial Public Class DatabaseContext
    Implements IDisposable

End Class
End Namespace
