#Region "Imports"
Imports System.Data
Imports System.Reflection.MethodBase
Imports System.Web.HttpContext
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports System.Web.UI.HtmlControls
#End Region
''' <summary>
''' Page that shows the theatre pre-operative checklist for the booking in the Tbslno request value
''' and saves the answers. Page_Load rebuilds the whole question table on every request through
''' DrawCheckList, which also puts the group list and the ungrouped question list in ViewState.
''' btnSave_Click walks those same lists, finds the generated inputs by their composed IDs and sends
''' one DTO per answered or previously answered question to TheaterBLL.
''' </summary>
Public Class Theatre_PreOperativeChecklist
    Inherits System.Web.UI.Page

#Region "Controls"
    Protected WithEvents EntryDate As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents ScriptManager1 As Global.System.Web.UI.ScriptManager
    ''' <summary>
    ''' Holds the one generated table with ID tblCheckList. DrawCheckList clears it and adds the
    ''' table back as its last step, so it is empty whenever drawing threw.
    ''' </summary>
    Protected WithEvents PlaceCheckList As Global.System.Web.UI.WebControls.PlaceHolder
    Protected WithEvents btnSave As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnPrev As Global.System.Web.UI.HtmlControls.HtmlButton
    Protected WithEvents btnSkip As Global.System.Web.UI.HtmlControls.HtmlButton
    Protected WithEvents UpdatePanel1 As Global.System.Web.UI.UpdatePanel
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm
#End Region

#Region "Declarations"
    ''' <summary>
    ''' Helper used for the session check, date parsing, logging and sending client script; a new
    ''' one is made with each page instance.
    ''' </summary>
    Private _genFun As New GenFunction
#End Region

#Region "Page Events"
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        _genFun.CheckSession()
        ' Runs on postbacks too. The table and its inputs are created in code, so they must be
        ' recreated with the same IDs on each request; ASP.NET applies posted values to controls
        ' added during Load before raising the click event, which is how btnSave_Click sees what
        ' the user ticked. It also refreshes ViewState("Group") and ViewState("otherCheckList")
        ' for this request before the click handler reads them.
        DrawCheckList()  ''---no need of postback regarding design view buildup
    End Sub
    ''' <summary>
    ''' Collects answers from the generated table into PreOperativeCheckListDTO objects and saves
    ''' them in one call to SavePreOperativeCheckList. It mirrors DrawCheckList's two passes,
    ''' grouped questions then the General section, and rebuilds each control ID from the same group
    ''' index and zero-based row position that DrawCheckList used.
    ''' </summary>
    Protected Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        Try
            Dim objTheaterBLL As New TheaterBLL
            Dim PreOpListDTOList As New List(Of PreOperativeCheckListDTO)
            Dim dtGrpList As DataTable
            ' Group index used in control IDs. After the group loop it is left at the group count,
            ' which is also the ID prefix of the General section.
            Dim cbSlCount As Integer = 0
            Dim bRet As Boolean
            ' Zero means DrawCheckList threw before adding its table.
            Dim iCtrlCount As Integer = PlaceCheckList.Controls.Count
            If iCtrlCount > 0 Then
                ' Looked up by the ID that DrawCheckList assigned to the table.
                Dim tblCheckList As Table = DirectCast(PlaceCheckList.FindControl("tblCheckList"), Table)
                Dim dtOther As DataTable
                ' This value was set during this request's Page_Load by DrawCheckList; it is not
                ' the one from the previous render.
                dtGrpList = DirectCast(ViewState("Group"), DataTable)
                If Not IsNothing(dtGrpList) Then
                    If dtGrpList.Rows.Count > 0 Then
                        For cbSlCount = 0 To dtGrpList.Rows.Count - 1

                            ' Runs the same filtered query that DrawCheckList ran for this group,
                            ' doubling single quotes in CG_CODE so the code stays inside the SQL
                            ' literal. Row positions here must match the rows drawn, so both calls
                            ' have to return the same rows in the same order. If a position has no
                            ' matching control, FindControl gives Nothing, the property access
                            ' throws and the Catch handles it.
                            Dim dtView As DataTable = objTheaterBLL.GetCheckList("TH", Request("Tbslno"), "PREOPCHK", " and COMMONCHECKLIST.CCN_SLNO in(select CHKLISTGROUPMAPPING.CCN_SLNO from CHKLISTGROUPMAPPING where CG_CODE='" & dtGrpList.Rows(cbSlCount).Item("CG_CODE").ToString.Replace("'", "''") & "')  ")
                            If Not IsNothing(dtView) Then
                                For iIndex As Integer = 0 To dtView.Rows.Count - 1
                                    ' IDs follow prefix_group_row, both zero-based. For example,
                                    ' the third question of the second group is chkYesQuest_1_2.
                                    Dim chkYes As HtmlInputCheckBox = DirectCast(tblCheckList.FindControl("chkYesQuest_" & cbSlCount & "_" & iIndex), HtmlInputCheckBox)
                                    Dim chkNo As HtmlInputCheckBox = DirectCast(tblCheckList.FindControl("chkNoQuest_" & cbSlCount & "_" & iIndex), HtmlInputCheckBox)
                                    Dim hidPreAnswer As HtmlInputHidden = DirectCast(tblCheckList.FindControl("hidPreAnswer_" & cbSlCount & "_" & iIndex), HtmlInputHidden)
                                    ' A question is sent when either box is ticked now or when it
                                    ' had a stored answer when drawn. So clearing both boxes on a
                                    ' previously answered question still produces a DTO, with
                                    ' Answer, YesAnswer and NoAnswer left at the DTO's defaults.
                                    ' Questions never answered and still unticked are skipped.
                                    If chkYes.Checked = True Or chkNo.Checked = True Or hidPreAnswer.Value.Trim.Length > 0 Then
                                        Dim preOpListDTO As New PreOperativeCheckListDTO
                                        With preOpListDTO
                                            .UserCode = CStr(Session("UserCode"))
                                            .MultiHospitalCode = CStr(Session("HoCode"))
                                            ' This is the same Tbslno request value that
                                            ' DrawCheckList used to load the stored answers.
                                            .TheaterBookSlno = Request("Tbslno")
                                            ' The booking date comes from the AdmitDate request
                                            ' value and must match dd/MM/yyyy hh:mm:ss tt. Any
                                            ' mismatch throws and the Catch logs it. Nothing is
                                            ' saved, because saving happens only after both loops
                                            ' finish.
                                            If Not _genFun.ConvertToDate(Request("AdmitDate").Trim(), .BookDate, "dd/MM/yyyy hh:mm:ss tt") Then
                                                Throw New Exception("Invalid Book Date")
                                            End If

                                            ' Yes wins if both boxes are ticked. Only the comment
                                            ' box of the chosen answer is read, so text typed in
                                            ' the other box is dropped.
                                            If chkYes.Checked = True Then
                                                .Answer = "Y"c
                                                .YesAnswer = (DirectCast(tblCheckList.FindControl("txtYesAnswer_" & cbSlCount & "_" & iIndex), HtmlControls.HtmlTextArea).Value).Trim
                                            ElseIf chkNo.Checked = True Then
                                                .Answer = "N"c
                                                .NoAnswer = (DirectCast(tblCheckList.FindControl("txtNoAnswer_" & cbSlCount & "_" & iIndex), HtmlControls.HtmlTextArea).Value).Trim

                                            End If
                                            ' The question key is read from the hidden input
                                            ' written at draw time, not from the rows queried
                                            ' above.
                                            .QuestSlno = (DirectCast(tblCheckList.FindControl("hidQuestSlno_" & cbSlCount & "_" & iIndex), HtmlControls.HtmlInputHidden).Value).Trim
                                            .CheckListtype = "PREOPCHK"
                                        End With
                                        ' One DTO per included question; the session user, the
                                        ' hospital code and the booking key are repeated on each
                                        ' one.
                                        PreOpListDTOList.Add(preOpListDTO)
                                    End If
                                Next
                            End If
                        Next
                    End If
                End If
                ' These are the ungrouped questions drawn under the General heading. Their IDs
                ' reuse cbSlCount, which now equals the group count: with three groups, the first
                ' General row is chkYesQuest_3_0. With no groups, or a Nothing group table,
                ' cbSlCount stays 0 here and in DrawCheckList, so the prefixes still agree.
                dtOther = DirectCast(ViewState("otherCheckList"), DataTable)
                ' Rows come from ViewState rather than a fresh query, unlike the grouped pass.
                If dtOther.Rows.Count > 0 Then
                    For iIndex As Integer = 0 To dtOther.Rows.Count - 1
                        Dim chkYes As HtmlInputCheckBox = DirectCast(tblCheckList.FindControl("chkYesQuest_" & cbSlCount & "_" & iIndex), HtmlInputCheckBox)
                        Dim chkNo As HtmlInputCheckBox = DirectCast(tblCheckList.FindControl("chkNoQuest_" & cbSlCount & "_" & iIndex), HtmlInputCheckBox)
                        Dim hidPreAnswer As HtmlInputHidden = DirectCast(tblCheckList.FindControl("hidPreAnswer_" & cbSlCount & "_" & iIndex), HtmlInputHidden)
                        ' Same inclusion rule as the grouped pass: ticked now, or had a stored
                        ' answer.
                        If chkYes.Checked = True Or chkNo.Checked = True Or hidPreAnswer.Value.Trim.Length > 0 Then
                            Dim preOpListDTO As New PreOperativeCheckListDTO
                            With preOpListDTO
                                .UserCode = CStr(Session("UserCode"))
                                .MultiHospitalCode = CStr(Session("HoCode"))
                                .TheaterBookSlno = Request("Tbslno")
                                If Not _genFun.ConvertToDate(Request("AdmitDate").Trim(), .BookDate, "dd/MM/yyyy hh:mm:ss tt") Then
                                    Throw New Exception("Invalid Book Date")
                                End If

                                If chkYes.Checked = True Then
                                    .Answer = "Y"c
                                    ' Comment box for the Yes answer of this General row; the ID
                                    ' scheme is the same as in the grouped pass.
                                    .YesAnswer = (DirectCast(tblCheckList.FindControl("txtYesAnswer_" & cbSlCount & "_" & iIndex), HtmlControls.HtmlTextArea).Value).Trim
                                ElseIf chkNo.Checked = True Then
                                    .Answer = "N"c
                                    .NoAnswer = (DirectCast(tblCheckList.FindControl("txtNoAnswer_" & cbSlCount & "_" & iIndex), HtmlControls.HtmlTextArea).Value).Trim

                                End If
                                .QuestSlno = (DirectCast(tblCheckList.FindControl("hidQuestSlno_" & cbSlCount & "_" & iIndex), HtmlControls.HtmlInputHidden).Value).Trim
                                .CheckListtype = "PREOPCHK"
                            End With
                            PreOpListDTOList.Add(preOpListDTO)
                        End If
                    Next
                End If
            Else
                ' Reached when the placeholder is empty, which happens when DrawCheckList threw
                ' before adding its table.
                _genFun.RunScript(Me, "ShowError('Warning','Control Not Found');", True)
                Exit Sub
            End If
            ' An empty list means no question was ticked and none had a stored answer, so the
            ' database is not called.
            If PreOpListDTOList.Count > 0 Then
                bRet = objTheaterBLL.SavePreOperativeCheckList(PreOpListDTOList)
                If bRet = True Then
                    _genFun.RunScript(Me, "ShowError('Info','Data saved ');", True)
                    ' Redraws from the database so the hidden stored answers, the ticks and the
                    ' follow-up visibility reflect what was just saved. The Clear at the start of
                    ' DrawCheckList keeps this second build from leaving two tables with the same
                    ' ID.
                    DrawCheckList()
                Else
                    _genFun.RunScript(Me, "ShowError('Error','Error on save');", True)
                End If
            Else
                _genFun.RunScript(Me, "ShowError('Warning','No check list changes found for save !');", True)
                Exit Sub
            End If
        Catch ex As Exception

            ' Logs the method name, the message and the raw URL, then shows a generic error. The
            ' same handler covers a bad AdmitDate and missing controls.
            _genFun.AddToLogFile("Method : " & GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            _genFun.RunScript(Me, "ShowError('Error','Error  ');", True)

        End Try
    End Sub
#End Region
#Region "Draw CheckList"
    ''' <summary>
    ''' Builds the checklist table from the database. It adds a header row, then for each group a
    ''' heading row and one row per question, then a General section for questions with no active
    ''' group mapping. Each question row carries the stored answer in hidden inputs, Yes and No
    ''' checkboxes preset from TBC_ANSWER, and a follow-up label and text area for each answer. The
    ''' group list and the General rows are kept in ViewState for btnSave_Click.
    ''' </summary>
    Private Sub DrawCheckList()
        Try
            Dim dtGrpList As DataTable
            Dim objTheaterBLL As New TheaterBLL
            Dim tblCheckList As New Table
            Dim cbSlCount As Integer = 0
            ' Clearing first lets this run twice in one request, from Page_Load and again after a
            ' save, without leaving two tables with the ID tblCheckList.
            PlaceCheckList.Controls.Clear()
            tblCheckList.CellPadding = "5"
            tblCheckList.CellSpacing = "0"
            tblCheckList.Attributes.Add("class", "CommonTable")
            tblCheckList.ID = "tblCheckList"
            tblCheckList.Style.Add("margin-bottom", "25px")
            tblCheckList.Style.Add("margin-top", "0px")
            tblCheckList.Style.Add("line-height", "15px")
            tblCheckList.Style.Add("cursor", "pointer")
            tblCheckList.Style.Add("text-align", "left")
            tblCheckList.Style.Add("width", "100%")
            ' The six header cells set the columns that every question row follows: number,
            ' question, Yes box, Yes follow-up, No box and No follow-up.
            Dim tblHeadRowMain As New TableRow
            tblHeadRowMain.Style.Add("background-color", "#e3e2e2")
            tblHeadRowMain.TableSection = TableRowSection.TableHeader
            Dim SCell As New TableCell
            SCell.Style.Add("width", "4%")
            SCell.Text = "<b>S#</b>"
            tblHeadRowMain.Controls.Add(SCell)
            Dim QuestCell As New TableCell
            QuestCell.Style.Add("width", "32%")
            QuestCell.Text = "<b>Question</b>"
            tblHeadRowMain.Controls.Add(QuestCell)
            Dim YNCell As New TableCell
            YNCell.Style.Add("width", "5%")
            YNCell.Text = "<b>Yes</b>"
            tblHeadRowMain.Controls.Add(YNCell)
            Dim YNCell_text As New TableCell
            YNCell_text.Style.Add("width", "30%")
            YNCell_text.Text = "<b></b>"
            tblHeadRowMain.Controls.Add(YNCell_text)
            Dim YNCell_No As New TableCell
            YNCell_No.Style.Add("width", "5%")
            YNCell_No.Text = "<b>No</b>"
            tblHeadRowMain.Controls.Add(YNCell_No)
            Dim YNCell_Nocmnts As New TableCell
            YNCell_Nocmnts.Style.Add("width", "30%")
            YNCell_Nocmnts.Text = "<b></b>"
            tblHeadRowMain.Controls.Add(YNCell_Nocmnts)
            tblCheckList.Controls.Add(tblHeadRowMain)
            ' The third argument is an empty filter, so every group the call returns for module TH
            ' and list PREOPCHK is drawn in the returned order. That order fixes the group index
            ' used in IDs.
            dtGrpList = objTheaterBLL.GetCheckListGroup("TH", "PREOPCHK", "")
            ' btnSave_Click reads this to repeat the per-group queries in the same order.
            ViewState("Group") = dtGrpList
            If Not IsNothing(dtGrpList) Then
                If dtGrpList.Rows.Count > 0 Then
                    For cbSlCount = 0 To dtGrpList.Rows.Count - 1
                        Dim rowGroupDesc As New TableRow
                        Dim cellGroupDesc As New TableCell
                        ' Spans all six columns set by the header row.
                        cellGroupDesc.ColumnSpan = 6
                        cellGroupDesc.Style.Add("padding", "2px")
                        cellGroupDesc.Style.Add("font-size", "12px")
                        cellGroupDesc.Style.Add("text-align", "left")
                        cellGroupDesc.Style.Add("background-color", "#CBC2C2")
                        cellGroupDesc.Text = ("<b>" & dtGrpList.Rows(cbSlCount).Item("CGC_DESC") & "</b>").Trim
                        rowGroupDesc.Controls.Add(cellGroupDesc)
                        tblCheckList.Controls.Add(rowGroupDesc)

                        ' Limits the question query to those mapped to this group's CG_CODE
                        ' through CHKLISTGROUPMAPPING. Doubling the quotes keeps a code that
                        ' contains an apostrophe inside the literal.
                        Dim dtView As DataTable = objTheaterBLL.GetCheckList("TH", Request("Tbslno"), "PREOPCHK", " and COMMONCHECKLIST.CCN_SLNO in(select CHKLISTGROUPMAPPING.CCN_SLNO from CHKLISTGROUPMAPPING where CG_CODE='" & dtGrpList.Rows(cbSlCount).Item("CG_CODE").ToString.Replace("'", "''") & "')  ")
                        If Not IsNothing(dtView) Then
                            ' cbSecItmCount is the zero-based position used in control IDs, while
                            ' iIndex is the one-based number shown. For example, the fourth
                            ' question shows 4 and its IDs end in _3.
                            Dim cbSecItmCount As Integer
                            cbSecItmCount = 0
                            Dim iIndex As Integer = 0
                            For Each rowAlias As DataRow In dtView.Rows
                                iIndex += 1
                                Dim rowNew As New TableRow
                                Dim cellSno As New TableCell
                                cellSno.Style.Add("width", "4%")
                                cellSno.Text = iIndex.ToString
                                rowNew.Controls.Add(cellSno)
                                Dim cellQues As New TableCell
                                cellQues.Style.Add("width", "32%")
                                cellQues.Attributes.Add("valign", "top")
                                Dim lblQues As New Label
                                lblQues.Text = rowAlias("CCC_DESC").ToString
                                cellQues.Controls.Add(lblQues)
                                ' Hidden question key, read back on save to set QuestSlno.
                                Dim hidQuestSlno As New HtmlInputHidden
                                hidQuestSlno.ID = "hidQuestSlno_" & cbSlCount & "_" & cbSecItmCount
                                hidQuestSlno.Value = rowAlias("CCN_SLNO").ToString
                                cellQues.Controls.Add(hidQuestSlno)
                                ' Keeps the answer as stored in the database, or empty when
                                ' TBC_ANSWER is NULL. On save, a non-empty value makes the
                                ' question be sent even if both boxes are now clear.
                                Dim hidPreAnswer As New HtmlInputHidden
                                hidPreAnswer.ID = "hidPreAnswer_" & cbSlCount & "_" & cbSecItmCount
                                If IsDBNull(rowAlias("TBC_ANSWER")) Then
                                    hidPreAnswer.Value = ""
                                Else
                                    hidPreAnswer.Value = rowAlias("TBC_ANSWER")
                                End If
                                cellQues.Controls.Add(hidPreAnswer)
                                rowNew.Controls.Add(cellQues)
                                Dim cellYes As New TableCell
                                cellYes.Style.Add("width", "5%")
                                cellYes.Attributes.Add("valign", "top")
                                cellYes.Style.Add("vertical-align", "top")
                                Dim chkYes As New HtmlInputCheckBox
                                chkYes.ID = "chkYesQuest_" & cbSlCount & "_" & cbSecItmCount
                                ' Ticks Yes only for a stored "Y"; NULL or any other value leaves
                                ' it clear.
                                If IsDBNull(rowAlias("TBC_ANSWER")) = False Then
                                    If rowAlias("TBC_ANSWER") = "Y" Then
                                        chkYes.Checked = True
                                    Else
                                        chkYes.Checked = False
                                    End If
                                Else
                                    chkYes.Checked = False
                                End If
                                chkYes.Attributes.Add("class", "clsYes")

                                cellYes.Controls.Add(chkYes)
                                rowNew.Controls.Add(cellYes)

                                Dim cellYesTxt As New TableCell
                                cellYesTxt.Style.Add("width", "30%")
                                cellYesTxt.Attributes.Add("valign", "top")
                                Dim DivYesTxt As New HtmlGenericControl("div")
                                DivYesTxt.Attributes.Add("class", "DivYesQuest")
                                Dim lblYesquest As New Label
                                If IsDBNull(rowAlias("CCC_YESQUEST")) = False Then
                                    lblYesquest.Text = rowAlias("CCC_YESQUEST").ToString
                                End If
                                lblYesquest.Attributes.Add("class", "lblYesQuest")
                                ' Pre-filled with any saved Yes comment even when hidden, so the
                                ' saved text is posted back as it was.
                                Dim txtYnText As New HtmlTextArea
                                txtYnText.ID = "txtYesAnswer_" & cbSlCount & "_" & cbSecItmCount
                                If IsDBNull(rowAlias("TBC_YESANS")) = False Then
                                    txtYnText.Value = rowAlias("TBC_YESANS")
                                End If
                                ' A question with a NULL or blank Yes prompt gets no visible label
                                ' or text area, whatever its answer.
                                If IsDBNull(rowAlias("CCC_YESQUEST")) = False Then
                                    If rowAlias("CCC_YESQUEST").ToString.Trim.Length <= 0 Then
                                        lblYesquest.Style.Add("display", "none")
                                        txtYnText.Style.Add("display", "none")
                                    End If
                                Else
                                    lblYesquest.Style.Add("display", "none")
                                    txtYnText.Style.Add("display", "none")
                                End If
                                txtYnText.Style.Add("width", "86%")
                                txtYnText.Style.Add("height", "20px")
                                DivYesTxt.Controls.Add(lblYesquest)
                                DivYesTxt.Controls.Add(New LiteralControl("<br/>"))
                                DivYesTxt.Controls.Add(txtYnText)
                                ' The whole Yes follow-up block starts hidden unless the stored
                                ' answer is "Y". Together with the check above, a stored "N" hides
                                ' the block, and a stored "Y" on a question with a blank prompt
                                ' shows the block but keeps its label and box hidden.
                                If IsDBNull(rowAlias("TBC_ANSWER")) = False Then
                                    If rowAlias("TBC_ANSWER") = "Y" Then
                                    Else
                                        DivYesTxt.Style.Add("display", "none")
                                    End If
                                Else
                                    DivYesTxt.Style.Add("display", "none")
                                End If

                                cellYesTxt.Controls.Add(DivYesTxt)
                                rowNew.Controls.Add(cellYesTxt)

                                ' The No column repeats the Yes logic against "N", CCC_NOQUEST and
                                ' TBC_NOANS, with IDs built from chkNoQuest_ and txtNoAnswer_.
                                Dim cellNo As New TableCell
                                cellNo.Style.Add("vertical-align", "top")
                                cellNo.Style.Add("width", "5%")
                                cellNo.Attributes.Add("valign", "top")
                                Dim chktNo As New HtmlInputCheckBox
                                chktNo.ID = "chkNoQuest_" & cbSlCount & "_" & cbSecItmCount
                                If IsDBNull(rowAlias("TBC_ANSWER")) = False Then
                                    If rowAlias("TBC_ANSWER") = "N" Then
                                        chktNo.Checked = True
                                    Else
                                        chktNo.Checked = False
                                    End If
                                Else
                                    chktNo.Checked = False
                                End If
                                chktNo.Attributes.Add("class", "clsNo")
                                cellNo.Controls.Add(chktNo)
                                rowNew.Controls.Add(cellNo)

                                Dim cellNoCmnt As New TableCell
                                cellNoCmnt.Style.Add("width", "30%")
                                cellNoCmnt.Attributes.Add("valign", "top")
                                Dim DivNoCmnt As New HtmlGenericControl("div")
                                DivNoCmnt.Attributes.Add("class", "DivNoQuest")
                                Dim lblNoquest As New Label
                                If IsDBNull(rowAlias("CCC_NOQUEST")) = False Then
                                    lblNoquest.Text = rowAlias("CCC_NOQUEST").ToString
                                End If
                                lblNoquest.Attributes.Add("class", "lblNoQuest")
                                Dim txtNoText As New HtmlTextArea
                                txtNoText.ID = "txtNoAnswer_" & cbSlCount & "_" & cbSecItmCount
                                If IsDBNull(rowAlias("TBC_NOANS")) = False Then
                                    txtNoText.Value = rowAlias("TBC_NOANS")
                                End If
                                If IsDBNull(rowAlias("CCC_NOQUEST")) = False Then
                                    If rowAlias("CCC_NOQUEST").ToString.Trim.Length <= 0 Then
                                        lblNoquest.Style.Add("display", "none")
                                        txtNoText.Style.Add("display", "none")
                                    End If
                                Else
                                    lblNoquest.Style.Add("display", "none")
                                    txtNoText.Style.Add("display", "none")
                                End If
                                txtNoText.Style.Add("width", "86%")
                                txtNoText.Style.Add("height", "20px")
                                DivNoCmnt.Controls.Add(lblNoquest)
                                DivNoCmnt.Controls.Add(New LiteralControl("<br/>"))
                                DivNoCmnt.Controls.Add(txtNoText)
                                ' The No follow-up block is visible at first only for a stored
                                ' "N".
                                If IsDBNull(rowAlias("TBC_ANSWER")) = False Then
                                    If rowAlias("TBC_ANSWER") = "N" Then
                                    Else
                                        DivNoCmnt.Style.Add("display", "none")
                                    End If
                                Else
                                    DivNoCmnt.Style.Add("display", "none")
                                End If
                                cellNoCmnt.Controls.Add(DivNoCmnt)
                                rowNew.Controls.Add(cellNoCmnt)

                                tblCheckList.Controls.Add(rowNew)
                                ' Incremented after the row is added, so the next question's IDs
                                ' end one higher. It restarts at zero for each group.
                                cbSecItmCount += 1

                            Next
                        End If
                    Next
                End If
            End If
                    ' This query finds the questions for the General section. The subquery lists
                    ' every CCN_SLNO that has a CHKLISTGROUPMAPPING row and whose COMMONCHECKLIST
                    ' entry is an active PREOPCHK question of module TH. The NOT IN filter keeps
                    ' every other question the checklist call returns.
                    Dim dtOtherList As DataTable
                    Dim stmt As String = "SELECT distinct CHKLISTGROUPMAPPING.CCN_SLNO"
                    stmt += "                FROM CHKLISTGROUPMAPPING, COMMONCHECKLIST "
                    stmt += "                WHERE CHKLISTGROUPMAPPING.CCN_SLNO = COMMONCHECKLIST.CCN_SLNO "
                    stmt += "   AND COMMONCHECKLIST.CCC_CHECKLISTID = 'PREOPCHK'"
                    stmt += "   AND CCC_MODULECODE = 'TH'"
                    stmt += "   AND CCC_STATUS = 'Y'"
                    ' Stored in ViewState so the save can walk the same rows without querying
                    ' again; the rows drawn below come from this same table.
                    dtOtherList = objTheaterBLL.GetCheckList("TH", Request("Tbslno"), "PREOPCHK", " and COMMONCHECKLIST.CCN_SLNO not in(" & stmt.Trim & ")  ")
                    ViewState("otherCheckList") = dtOtherList
                    ' When there are no ungrouped questions, no General heading or rows are drawn.
                    If dtOtherList.Rows.Count > 0 Then
                        Dim rowGroupDesc As New TableRow
                        Dim cellGroupDesc As New TableCell
                        cellGroupDesc.ColumnSpan = 6
                        cellGroupDesc.Style.Add("padding", "2px")
                        cellGroupDesc.Style.Add("font-size", "12px")
                        cellGroupDesc.Style.Add("text-align", "left")
                        cellGroupDesc.Style.Add("background-color", "#CBC2C2")
                        cellGroupDesc.Text = "<b>General</b>"
                        rowGroupDesc.Controls.Add(cellGroupDesc)
                        tblCheckList.Controls.Add(rowGroupDesc)

                        ' iRunCnt is the one-based number shown and iSecrunningCnt the zero-based
                        ' ID suffix; both start again for this section.
                        Dim iRunCnt As Integer = 0
                        Dim iSecrunningCnt As Integer = 0
                        For Each rowAlias1 As Object In dtOtherList.Rows
                            iRunCnt += 1
                            Dim rowNew As New TableRow
                            Dim cellSno As New TableCell
                            cellSno.Style.Add("width", "4%")
                            cellSno.Text = iRunCnt.ToString
                            rowNew.Controls.Add(cellSno)
                            Dim cellQues As New TableCell
                            cellQues.Style.Add("width", "32%")
                            cellQues.Attributes.Add("valign", "top")
                            Dim lblQues As New Label
                            lblQues.Text = rowAlias1("CCC_DESC").ToString
                            cellQues.Controls.Add(lblQues)
                            Dim hidQuestSlno As New HtmlInputHidden
                            ' cbSlCount here is the group count left by the loop above, or 0 with
                            ' no groups. This gives the General section its own prefix, for
                            ' example hidQuestSlno_2_0 after two groups.
                            hidQuestSlno.ID = "hidQuestSlno_" & cbSlCount & "_" & iSecrunningCnt
                            hidQuestSlno.Value = rowAlias1("CCN_SLNO").ToString
                            cellQues.Controls.Add(hidQuestSlno)
                            rowNew.Controls.Add(cellQues)

                            ' Added to cellQues after that cell is already in the row; it still
                            ' renders inside the question cell because the row holds the same cell
                            ' object.
                            Dim hidPreAnswer As New HtmlInputHidden
                            hidPreAnswer.ID = "hidPreAnswer_" & cbSlCount & "_" & iSecrunningCnt
                            If IsDBNull(rowAlias1("TBC_ANSWER")) Then
                                hidPreAnswer.Value = ""
                            Else
                                hidPreAnswer.Value = rowAlias1("TBC_ANSWER")
                            End If
                            cellQues.Controls.Add(hidPreAnswer)

                            Dim cellYes As New TableCell
                            cellYes.Style.Add("width", "5%")
                            cellYes.Style.Add("vertical-align", "top")
                            cellYes.Attributes.Add("valign", "top")
                            Dim chkYes As New HtmlInputCheckBox
                            chkYes.ID = "chkYesQuest_" & cbSlCount & "_" & iSecrunningCnt
                            ' Presets the box from the stored answer the same way as the grouped
                            ' rows.
                            If IsDBNull(rowAlias1("TBC_ANSWER")) = False Then
                                If rowAlias1("TBC_ANSWER") = "Y" Then
                                    chkYes.Checked = True
                                Else
                                    chkYes.Checked = False
                                End If
                            Else
                                chkYes.Checked = False
                            End If
                            chkYes.Attributes.Add("class", "clsYes")

                            cellYes.Controls.Add(chkYes)
                            rowNew.Controls.Add(cellYes)

                            Dim cellYesTxt As New TableCell
                            cellYesTxt.Style.Add("width", "30%")
                            cellYesTxt.Attributes.Add("valign", "top")
                            Dim DivYesTxt As New HtmlGenericControl("div")
                            DivYesTxt.Attributes.Add("class", "DivYesQuest")
                            Dim lblYesquest As New Label
                            If IsDBNull(rowAlias1("CCC_YESQUEST")) = False Then
                                lblYesquest.Text = rowAlias1("CCC_YESQUEST").ToString
                            End If
                            lblYesquest.Attributes.Add("class", "lblYesQuest")
                            Dim txtYnText As New HtmlTextArea
                            txtYnText.ID = "txtYesAnswer_" & cbSlCount & "_" & iSecrunningCnt
                            If IsDBNull(rowAlias1("TBC_YESANS")) = False Then
                                txtYnText.Value = rowAlias1("TBC_YESANS")
                            End If
                            If IsDBNull(rowAlias1("CCC_YESQUEST")) = False Then
                                If rowAlias1("CCC_YESQUEST").ToString.Trim.Length <= 0 Then
                                    lblYesquest.Style.Add("display", "none")
                                    txtYnText.Style.Add("display", "none")
                                End If
                            Else
                                lblYesquest.Style.Add("display", "none")
                                txtYnText.Style.Add("display", "none")
                            End If
                            txtYnText.Style.Add("width", "86%")
                            txtYnText.Style.Add("height", "20px")
                            DivYesTxt.Controls.Add(lblYesquest)
                            DivYesTxt.Controls.Add(New LiteralControl("<br/>"))
                            DivYesTxt.Controls.Add(txtYnText)
                            ' The follow-up block visibility follows the same rules as in the
                            ' grouped rows.
                            If IsDBNull(rowAlias1("TBC_ANSWER")) = False Then
                                If rowAlias1("TBC_ANSWER") = "Y" Then
                                Else
                                    DivYesTxt.Style.Add("display", "none")
                                End If
                            Else
                                DivYesTxt.Style.Add("display", "none")
                            End If
                            cellYesTxt.Controls.Add(DivYesTxt)
                            rowNew.Controls.Add(cellYesTxt)

                            Dim cellNo As New TableCell
                            cellNo.Style.Add("width", "5%")
                            cellNo.Style.Add("vertical-align", "top")
                            cellNo.Attributes.Add("valign", "top")
                            Dim chktNo As New HtmlInputCheckBox
                            chktNo.ID = "chkNoQuest_" & cbSlCount & "_" & iSecrunningCnt
                            If IsDBNull(rowAlias1("TBC_ANSWER")) = False Then
                                If rowAlias1("TBC_ANSWER") = "N" Then
                                    chktNo.Checked = True
                                Else
                                    chktNo.Checked = False
                                End If
                            Else
                                chktNo.Checked = False
                            End If
                            chktNo.Attributes.Add("class", "clsNo")
                            cellNo.Controls.Add(chktNo)
                            rowNew.Controls.Add(cellNo)

                            Dim cellNoCmnt As New TableCell
                            cellNoCmnt.Style.Add("width", "30%")
                            cellNoCmnt.Attributes.Add("valign", "top")
                            Dim DivNoCmnt As New HtmlGenericControl("div")
                            DivNoCmnt.Attributes.Add("class", "DivNoQuest")
                            Dim lblNoquest As New Label
                            If IsDBNull(rowAlias1("CCC_NOQUEST")) = False Then
                                lblNoquest.Text = rowAlias1("CCC_NOQUEST").ToString
                            End If
                            lblNoquest.Attributes.Add("class", "lblNoQuest")
                            Dim txtNoText As New HtmlTextArea
                            txtNoText.ID = "txtNoAnswer_" & cbSlCount & "_" & iSecrunningCnt
                            If IsDBNull(rowAlias1("TBC_NOANS")) = False Then
                                txtNoText.Value = rowAlias1("TBC_NOANS")
                            End If
                            If IsDBNull(rowAlias1("CCC_NOQUEST")) = False Then
                                If rowAlias1("CCC_NOQUEST").ToString.Trim.Length <= 0 Then
                                    lblNoquest.Style.Add("display", "none")
                                    txtNoText.Style.Add("display", "none")
                                End If
                            Else
                                lblNoquest.Style.Add("display", "none")
                                txtNoText.Style.Add("display", "none")
                            End If
                            txtNoText.Style.Add("width", "86%")
                            txtNoText.Style.Add("height", "20px")
                            DivNoCmnt.Controls.Add(lblNoquest)
                            DivNoCmnt.Controls.Add(New LiteralControl("<br/>"))
                            DivNoCmnt.Controls.Add(txtNoText)
                            If IsDBNull(rowAlias1("TBC_ANSWER")) = False Then
                                If rowAlias1("TBC_ANSWER") = "N" Then
                                Else
                                    DivNoCmnt.Style.Add("display", "none")
                                End If
                            Else
                                DivNoCmnt.Style.Add("display", "none")
                            End If
                            cellNoCmnt.Controls.Add(DivNoCmnt)
                            rowNew.Controls.Add(cellNoCmnt)

                            tblCheckList.Controls.Add(rowNew)
                            iSecrunningCnt += 1
                        Next
                    End If
            ' Keeps the group count, the same value used as the General section's ID prefix.
            ViewState("TotalCount") = cbSlCount
            ' Added last, so any exception above leaves the placeholder empty. A later save then
            ' reports Control Not Found instead of reading a half-built table.
            PlaceCheckList.Controls.Add(tblCheckList)

        Catch ex As Exception
            ' Logged and shown as a generic error; the page still renders, but with no checklist.
            _genFun.AddToLogFile("Method : " & GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            _genFun.RunScript(Me, "ShowError('Error','Error  ');", True)
        End Try
    End Sub
#End Region

End Class
