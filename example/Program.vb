' The start: a console host doing the screen engine's part. It creates the screen's business
' object, hands it the request XML as the engine would and prints the status and XML it returns.
Public Module Program
    Public Function Main(ByVal args() As String) As Integer
        If args.Length < 3 OrElse (args(0) <> "AgentEntity" AndAlso args(0) <> "INSInstanceEnt") Then
            Console.Error.WriteLine("usage: <AgentEntity|INSInstanceEnt> <method> <request.xml> [purpose | control event]")
            Return 2
        End If
        Dim strCnStr As String = New WELNONOFRW.FRW.CBS_Config.CBS_Config().GetCnStr()
        If Not File.Exists(New SqliteConnectionStringBuilder(strCnStr).DataSource) Then FnCreateDatabase(strCnStr)
        Dim objScreen As Object = If(args(0) = "AgentEntity", New OM_AgntEnt.OM_AgentEntity(), CObj(New OM_INSInstanceEnt()))
        objScreen.ScrXmlSchema = ""
        objScreen.ScrXmlCaption = File.ReadAllText(Path.Combine(AppContext.BaseDirectory, args(0) & ".caption.xml"))
        Dim strXml As String = File.ReadAllText(args(2))
        Dim objResult As Object
        Select Case args(1)
            Case "FnInitPage" : objResult = objScreen.FnInitPage(strXml, False)
            Case "FnFetchFrmDB" : objResult = objScreen.FnFetchFrmDB(strXml, False)
            Case "FnSetToDB" : objResult = objScreen.FnSetToDB(strXml, "False")
            Case "FnDeleteFrmDB" : objResult = objScreen.FnDeleteFrmDB(strXml, "False")
            Case "FnRtnListItem" : objResult = objScreen.FnRtnListItem(args(3), strXml)
            Case "FnCallFrmUIEvent" : objResult = objScreen.FnCallFrmUIEvent(strXml, args(3), args(4), False)
            Case Else
                Console.Error.WriteLine("unknown method: " & args(1))
                Return 2
        End Select
        If TypeOf objResult Is String Then
            Console.WriteLine(objResult)
        Else
            Console.WriteLine(objResult(0))
            Console.WriteLine(objResult(1))
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Creates the database of strCnStr: the framework's tables, the screens' tables and the sample data.
    ''' </summary>
    Public Sub FnCreateDatabase(ByVal strCnStr As String)
        Using objCn As New SqliteConnection(strCnStr)
            objCn.Open()
            For Each strScript As String In {"framework.sql", Path.Combine("Database", "WELNONO.sql"), "seed.sql"}
                Using objCmd As SqliteCommand = objCn.CreateCommand()
                    objCmd.CommandText = File.ReadAllText(Path.Combine(AppContext.BaseDirectory, strScript))
                    objCmd.ExecuteNonQuery()
                End Using
            Next
        End Using
    End Sub
End Module
