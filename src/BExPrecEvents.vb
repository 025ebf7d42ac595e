Namespace Global.com.sap.bi.et.precalculation.BExPrecInstance
    ''' <summary>
    ''' The service only creates this class.
    ''' </summary>
    Public Class BExPrecEvents
    End Class
End Namespace
