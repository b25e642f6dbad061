''' <summary>
''' Holds the base directory path, a data reference and a HandyFunctionsclass helper.
''' </summary>
Public Class GameClassSmall
    Public AppPath As String = System.AppDomain.CurrentDomain.BaseDirectory
    Public Data As DataClass
    Public HandyFunctionsObj As New HandyFunctionsclass(Nothing)

End Class
