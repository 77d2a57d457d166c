' Small working replacement of the framework's sequence assembly, which cannot be had.
' Table FRW_tSeq keeps the last value claimed for each purpose and branch.
Namespace WELNONOFRW.FRW.TTSeqCreator
    Public Class DAComCon_SeqCreator
        Private ReadOnly objDB As New DAComCon()

        ''' <summary>
        ''' The next value of the sequence (a preview: nothing is stored).
        ''' </summary>
        Public Function GetNextValue(ByVal key As String, ByVal purpose As String, ByVal brId As String) As String
            Return FnValue(FnLastValue(key, purpose, brId) + 1, "0")
        End Function

        ''' <summary>
        ''' Claims curVal when it is the next value (Changed "0"), else claims the next value (Changed "1").
        ''' </summary>
        Public Function SetNextValue(ByVal key As String, ByVal curVal As String, ByVal purpose As String, ByVal format As String, ByVal brId As String) As String
            Dim lngNext As Long = FnLastValue(key, purpose, brId) + 1
            objDB.FuncExecute(key, "INSERT INTO FRW_tSeq (Purpose, BrID, LastValue) VALUES (@p0, @p1, @p2) " &
                "ON CONFLICT (Purpose, BrID) DO UPDATE SET LastValue = excluded.LastValue", purpose, If(brId, ""), lngNext)
            Return FnValue(lngNext, If(curVal = lngNext.ToString(), "0", "1"))
        End Function

        Private Function FnLastValue(ByVal key As String, ByVal purpose As String, ByVal brId As String) As Long
            Dim dt As DataTable = objDB.FuncGetTable(key, "SELECT LastValue FROM FRW_tSeq WHERE Purpose = @p0 AND BrID = @p1", purpose, If(brId, ""))
            Return If(dt.Rows.Count = 0, 0, CLng(dt.Rows(0)(0)))
        End Function

        Private Shared Function FnValue(ByVal lngValue As Long, ByVal strChanged As String) As String
            Dim dt As New DataTable("Seq")
            dt.Columns.Add("Value")
            dt.Columns.Add("Changed")
            dt.Rows.Add(lngValue.ToString(), strChanged)
            Return DAComCon.FnTableXML(dt)
        End Function
    End Class
End Namespace
