' Small working replacement of the framework's configuration assembly, which cannot be had.
Namespace WELNONOFRW.FRW.CBS_Config
    Public Class CBS_Config
        ''' <summary>
        ''' The SQLite connection string: the setting WELNONO_CNSTR, else welnono.db in the current folder.
        ''' </summary>
        Public Function GetCnStr() As String
            Dim strCn As String = Environment.GetEnvironmentVariable("WELNONO_CNSTR")
            Return If(String.IsNullOrEmpty(strCn), "Data Source=welnono.db", strCn)
        End Function
    End Class
End Namespace
