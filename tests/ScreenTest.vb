<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test runs on a new database, made as the example host makes it, with the host's sample
''' requests and captions.
''' </summary>
Public MustInherit Class ScreenTest
    Implements IDisposable

    Private ReadOnly strDb As String = Path.Combine(Path.GetTempPath(), "welnono-test-" & Guid.NewGuid().ToString("N") & ".db")

    Protected Sub New()
        Environment.SetEnvironmentVariable("WELNONO_CNSTR", "Data Source=" & strDb & ";Pooling=False")
        WELNONO.Example.Program.FnCreateDatabase(Environment.GetEnvironmentVariable("WELNONO_CNSTR"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            File.Delete(strDb)
        Catch ex As IOException
        End Try
    End Sub

    Protected Shared Function Caption(ByVal strScreen As String) As String
        Return File.ReadAllText(Path.Combine(AppContext.BaseDirectory, strScreen & ".caption.xml"))
    End Function

    ''' <summary>
    ''' The sample request strFile with the first element of each name in pairs set to the value after it.
    ''' </summary>
    Protected Shared Function Req(ByVal strFile As String, ByVal ParamArray pairs() As String) As String
        Dim objDoc As XDocument = XDocument.Load(Path.Combine(AppContext.BaseDirectory, strFile))
        For i As Integer = 0 To pairs.Length - 2 Step 2
            objDoc.Descendants(pairs(i)).First().Value = pairs(i + 1)
        Next
        Return objDoc.ToString()
    End Function

    ''' <summary>
    ''' The value of the first element named strName in the screen XML.
    ''' </summary>
    Protected Shared Function Field(ByVal strXml As String, ByVal strName As String) As String
        Return XDocument.Parse(strXml).Descendants(strName).First().Value
    End Function

    ''' <summary>
    ''' The messages of the screen XML, each as "ID:text", joined by " / ".
    ''' </summary>
    Protected Shared Function Msgs(ByVal strXml As String) As String
        Return String.Join(" / ", XDocument.Parse(strXml).Descendants("MESSAGE").Select(Function(m) m.@ID & ":" & m.Value))
    End Function

    ''' <summary>
    ''' The first cell of a query on the test database, values bound to @p0, @p1, ...; "" when no row.
    ''' </summary>
    Protected Shared Function Sql(ByVal strSql As String, ByVal ParamArray values() As Object) As String
        Dim dt As DataTable = New TTDataAccess.FRW.TTDataAccess.DAComCon().FuncGetTable("", strSql, values)
        Return If(dt.Rows.Count = 0, "", dt.Rows(0)(0))
    End Function
End Class
