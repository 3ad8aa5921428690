Namespace Cylaza.Sysatro.CAS.Core
    Public Class TheaterBLL
        ''' <summary>
        ''' Read once per instance from the CAS connection string; each method opens and disposes
        ''' its own connection.
        ''' </summary>
        Private ReadOnly _connectionString As String = ConfigurationManager.ConnectionStrings("CAS").ConnectionString

        Public Function GetCheckListGroup(ByVal moduleCode As String, ByVal checkListId As String, ByVal extraWhere As String) As DataTable
            ' Returns the groups for one module and checklist id; extraWhere is appended after the
            ' parameterised conditions, so it must start with AND or be empty. GetTable always
            ' binds tbslno as well, here as 0, which this query does not use.
            Return GetTable("SELECT CG_CODE, CGC_DESC FROM CHKLISTGROUP" &
                            " WHERE CGC_MODULECODE = @module AND CGC_CHECKLISTID = @checklist " & extraWhere & " ORDER BY CG_CODE", moduleCode, 0, checkListId)
        End Function

        Public Function GetCheckList(ByVal moduleCode As String, ByVal tbslno As Long, ByVal checkListId As String, ByVal extraWhere As String) As DataTable
            ' Every active question of the checklist appears once; the left join brings in this
            ' booking's saved answer and comments for the same checklist type, and leaves the TBC_
            ' columns null where nothing was saved.
            Return GetTable("SELECT COMMONCHECKLIST.CCN_SLNO, CCC_DESC, CCC_YESQUEST, CCC_NOQUEST, TBC_ANSWER, TBC_YESANS, TBC_NOANS" &
                            " FROM COMMONCHECKLIST LEFT JOIN THEATREBOOKCHECKLIST ON TBC_CCN_SLNO = COMMONCHECKLIST.CCN_SLNO" &
                            " AND TBC_TBSLNO = @tbslno AND TBC_CHECKLISTTYPE = @checklist" &
                            " WHERE CCC_MODULECODE = @module AND CCC_CHECKLISTID = @checklist AND CCC_STATUS = 'Y' " & extraWhere &
                            " ORDER BY COMMONCHECKLIST.CCN_SLNO", moduleCode, tbslno, checkListId)
        End Function

        ''' <summary>
        ''' Replaces each listed answer by deleting any earlier row for the same booking, question
        ''' and type and then inserting the new one, all in one transaction; an empty list commits
        ''' nothing and returns True.
        ''' </summary>
        Public Function SavePreOperativeCheckList(ByVal preOpList As List(Of PreOperativeCheckListDTO)) As Boolean
            Try
                Using conn As New NpgsqlConnection(_connectionString)
                    conn.Open()
                    Using trans As NpgsqlTransaction = conn.BeginTransaction()
                        For Each preOp As PreOperativeCheckListDTO In preOpList
                            Using cmd As New NpgsqlCommand("DELETE FROM THEATREBOOKCHECKLIST WHERE TBC_TBSLNO = @tbslno AND TBC_CCN_SLNO = @quest AND TBC_CHECKLISTTYPE = @type;" &
                                                           " INSERT INTO THEATREBOOKCHECKLIST (TBC_TBSLNO, TBC_CCN_SLNO, TBC_CHECKLISTTYPE, TBC_ANSWER, TBC_YESANS, TBC_NOANS, TBC_BOOKDATE, TBC_USERCODE, TBC_HOCODE)" &
                                                           " VALUES (@tbslno, @quest, @type, @answer, @yes, @no, @bookdate, @user, @hocode)", conn, trans)
                                cmd.Parameters.AddWithValue("tbslno", preOp.TheaterBookSlno)
                                cmd.Parameters.AddWithValue("quest", preOp.QuestSlno)
                                cmd.Parameters.AddWithValue("type", preOp.CheckListtype)
                                ' Answer is a Char, so Nothing compares as ChrW(0); that default
                                ' is saved as NULL, and any other character as a one-letter
                                ' string.
                                cmd.Parameters.AddWithValue("answer", If(preOp.Answer = Nothing, DBNull.Value, CObj(preOp.Answer.ToString)))
                                ' Only Nothing becomes NULL here; an empty string is saved as it
                                ' is.
                                cmd.Parameters.AddWithValue("yes", If(CObj(preOp.YesAnswer), DBNull.Value))
                                cmd.Parameters.AddWithValue("no", If(CObj(preOp.NoAnswer), DBNull.Value))
                                cmd.Parameters.AddWithValue("bookdate", preOp.BookDate)
                                cmd.Parameters.AddWithValue("user", If(CObj(preOp.UserCode), DBNull.Value))
                                cmd.Parameters.AddWithValue("hocode", If(CObj(preOp.MultiHospitalCode), DBNull.Value))
                                cmd.ExecuteNonQuery()
                            End Using
                        Next
                        ' Commit runs only after every row succeeds; if any command throws,
                        ' disposing the uncommitted transaction rolls back all earlier rows of the
                        ' list.
                        trans.Commit()
                    End Using
                End Using
                Return True
            Catch ex As Exception
                Call New GenFunction().AddToLogFile("Method : SavePreOperativeCheckList , Exception: " & ex.Message, ex, "", "")
                ' Callers learn of a failure only through False, because the exception is logged
                ' and not rethrown.
                Return False
            End Try
        End Function

        Private Function GetTable(ByVal sql As String, ByVal moduleCode As String, ByVal tbslno As Long, ByVal checkListId As String) As DataTable
            Dim table As New DataTable("CheckList")
            Using conn As New NpgsqlConnection(_connectionString)
                Using adapter As New NpgsqlDataAdapter(sql, conn)
                    adapter.SelectCommand.Parameters.AddWithValue("module", moduleCode)
                    adapter.SelectCommand.Parameters.AddWithValue("tbslno", tbslno)
                    adapter.SelectCommand.Parameters.AddWithValue("checklist", checkListId)
                    ' Fill opens and closes the connection itself, so it is never opened here.
                    adapter.Fill(table)
                End Using
            End Using
            Return table
        End Function
    End Class
End Namespace
