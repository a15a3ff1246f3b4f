Public Module Parametros
    ''' <summary>
    ''' The highest link version this build accepts.
    ''' </summary>
    Public Const Version As Integer = 4

    ''' <summary>
    ''' brinonex://TOKEN, an optional "/", then an optional query such as ?version=4&amp;entorno=desarrollo.
    ''' </summary>
    Public Const PatronUrl As String = "^brinonex://[\w.-]*/?(\?.*)?$"
End Module
