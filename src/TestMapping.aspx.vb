' Maps a selected lab analyzer's own procedure codes to lab procedures. The first request fills
' the analyzer dropdown and binds the mapping repeater. Choosing an analyzer rebinds the repeater
' with that analyzer's saved mappings and keeps its equipment type code in a hidden field. Add and
' Remove rebuild the current rows from the rendered repeater controls with FillDataTable, change
' that table and bind it again, so unsaved rows live only in the page's controls between
' postbacks. Save reads the same item controls into DTOs, hands them to the business layer with
' the analyzer code and reloads. The shared LoadData page method returns procedure-search
' suggestions as an HTML list.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports Cylaza.Sysatro.CAS.Core

Public Class LabResult_TestMapping
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    Protected WithEvents ScriptManager1 As Global.System.Web.UI.ScriptManager
    Protected WithEvents hdnChanged As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents ddlAnalyzer As Global.System.Web.UI.WebControls.DropDownList
    ''' <summary>
    ''' Holds the equipment type code of the analyzer chosen in ddlAnalyzer; the dropdown change
    ''' handler sets it and Save copies it into every DTO.
    ''' </summary>
    Protected WithEvents hidEqTypeCode As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents rptLabAnalyzer As Global.System.Web.UI.WebControls.Repeater
    Protected WithEvents UpdPanel As Global.System.Web.UI.UpdatePanel
    Protected WithEvents btSave As Global.System.Web.UI.WebControls.Button
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    Dim _genFn As New GenFunction
    ''' <summary>
    ''' This Event handles the page load actions
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' On the first request the repeater is bound with "0", the value carried by the dropdown's
        ' "--Select--" item.
        If Not IsPostBack Then
            Dim Parameter As String
            Parameter = "0"
            LoadLabAnalyzers()
            LoadSavedProcedures(Parameter)
        ElseIf Request.Form("__EVENTTARGET") = ddlAnalyzer.UniqueID Then
            ' The unsaved-changes flag is cleared when the analyzer changes, as its saved mappings
            ' replace the rows. Add and Remove set it to "1", a successful save sets it to "0", and
            ' any other postback keeps it.
            hdnChanged.Value = "0"
        End If
    End Sub

    ''' <summary>
    ''' This Event handles the Change Event of Dropdown (ddlAnalyzer)
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Sub ddlAnalyzer_SelectedIndexChanged(sender As Object, e As EventArgs)
        ' The repeater is rebound before the type code is fetched, so the rows change even if that
        ' lookup then throws into the catch below.
        Try
            Dim Parameter As String
            Dim eqtypecode As String
            Parameter = ddlAnalyzer.SelectedValue
            Dim objTestMapping As New Cylaza.Sysatro.CAS.Domain.TestMappingBLL
            LoadSavedProcedures(Parameter)
            eqtypecode = objTestMapping.GetEquipmentTypeCodeforEquipmentSelected(Parameter)
            hidEqTypeCode.Value = eqtypecode

            ' The repeater has just rendered new rows, so the client-side SetDatatable call is
            ' registered again for this response.
            RunScript("SetDatatable('tblLabAnalyzer');")
        Catch ex As Exception
            _genFn.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            _genFn.RunScript(Me, "ShowError('Error','Failed to Fill Data.');", True)
        End Try
    End Sub


    ''' <summary>
    ''' This Event handles the Item Command Event of Repeater
    ''' </summary>
    ''' <param name="source"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Sub rptLabAnalyzer_ItemCommand(source As Object, e As System.Web.UI.WebControls.RepeaterCommandEventArgs) Handles rptLabAnalyzer.ItemCommand
        ' Handles both footer commands by rebuilding the current rows from the rendered controls,
        ' since the repeater keeps no data source across postbacks.
        Dim dt As New DataTable
        'Getting these columns
        'PDC_DESC  PD_CODE PG_CODE EPC_PDCODE EPC_SMCODE EPC_SEND EPC_FORMULA
        Dim hidPgcode As String
        Dim ValPdCode As String
        Dim ValEpcSendCode As String
        Dim ValEpcFormulaCode As String
        Dim ValEpcPdCode As String
        Dim Val_Disp As String
        Dim ValEpcSmCode As String
        Try
            ViewState("Added") = ""
            If e.CommandName = "Remove" Then
                dt = FillDataTable()
                ' CommandArgument is read as the zero-based position in the rebuilt table, which
                ' follows repeater item order; for three rows, an argument of 1 removes the middle
                ' one.
                dt.Rows.RemoveAt(CInt(e.CommandArgument))
                rptLabAnalyzer.DataSource = dt
                rptLabAnalyzer.DataBind()
                ' DataBind recreated the footer, so the last repeater child, taken here as the
                ' footer item, is looked up again before its name box gets focus.
                DirectCast(rptLabAnalyzer.Controls(rptLabAnalyzer.Controls.Count - 1).Controls(0).FindControl("txtProcedureName"), HtmlInputText).Focus()
                hdnChanged.Value = "1"
                ViewState("Removed") = "Y"
            ElseIf e.CommandName = "Add" Then
                ' "0" is the placeholder value, so no mapping can be added until a real analyzer
                ' is chosen.
                If ddlAnalyzer.SelectedValue = "0" Then
                    RunScript("ShowError('Warning','Select any Analyzer'); $('#ddlAnalyzer').focus(); ")
                    Exit Sub
                End If
                ' The hidden procedure code is the check here, not the visible name, so typed text
                ' that was not picked from the suggestion list is refused.
                If DirectCast(rptLabAnalyzer.Controls(rptLabAnalyzer.Controls.Count - 1).Controls(0).FindControl("hidFooterProcedureCode"), HtmlInputHidden).Value = "" Then
                    DirectCast(rptLabAnalyzer.Controls(rptLabAnalyzer.Controls.Count - 1).Controls(0).FindControl("txtProcedureName"), HtmlInputText).Focus()
                    RunScript("ShowError('Warning','Enter Procedure Name'); $('#rptAllergy_txtProcedureName').focus();")
                    RunScript("SetDatatable('tblLabAnalyzer');")
                    Exit Sub
                End If

                If DirectCast(rptLabAnalyzer.Controls(rptLabAnalyzer.Controls.Count - 1).Controls(0).FindControl("txtProcedureCode"), HtmlInputText).Value = "" Then
                    DirectCast(rptLabAnalyzer.Controls(rptLabAnalyzer.Controls.Count - 1).Controls(0).FindControl("txtProcedureCode"), HtmlInputText).Focus()
                    RunScript("ShowError('Warning','Enter Analyzer Procedure Code'); $('#rptAllergy_txtProcedureCode').focus();")
                    RunScript("SetDatatable('tblLabAnalyzer');")
                    Exit Sub
                End If

                dt = FillDataTable()
                ' FillDataTable adds one row per repeater item, so the new row is appended only
                ' when the rebuilt table matched every item.
                If dt.Rows.Count = rptLabAnalyzer.Items.Count Then
                    Val_Disp = DirectCast(rptLabAnalyzer.Controls(rptLabAnalyzer.Controls.Count - 1).Controls(0).FindControl("txtProcedureName"), HtmlInputText).Value.Trim
                    ValPdCode = DirectCast(rptLabAnalyzer.Controls(rptLabAnalyzer.Controls.Count - 1).Controls(0).FindControl("hidFooterProcedureCode"), HtmlInputHidden).Value
                    hidPgcode = DirectCast(rptLabAnalyzer.Controls(rptLabAnalyzer.Controls.Count - 1).Controls(0).FindControl("hidFooterPGCode"), HtmlInputHidden).Value
                    ValEpcPdCode = DirectCast(rptLabAnalyzer.Controls(rptLabAnalyzer.Controls.Count - 1).Controls(0).FindControl("txtProcedureCode"), HtmlInputText).Value.Trim
                    ValEpcSmCode = DirectCast(rptLabAnalyzer.Controls(rptLabAnalyzer.Controls.Count - 1).Controls(0).FindControl("txtEquipmentCode"), HtmlInputText).Value.Trim
                    'check for duplicate entry
                    If dt.Select("PD_CODE='" & ValPdCode.Replace("'", "''") & "'").Count <> 0 Then
                        RunScript("ShowError('Warning','Item already added'); $('#rptAllergy_txtProcedureCode').focus();")
                        RunScript("SetDatatable('tblLabAnalyzer');")
                        Exit Sub
                    End If

                    ' The checkbox is stored as the letters "Y" or "N", the same text the item
                    ' template's send label carries and Save passes on.
                    If DirectCast(rptLabAnalyzer.Controls(rptLabAnalyzer.Controls.Count - 1).Controls(0).FindControl("chkSendtoAnalyzer"), HtmlInputCheckBox).Checked Then
                        ValEpcSendCode = "Y"
                    Else
                        ValEpcSendCode = "N"
                    End If

                    ValEpcFormulaCode = DirectCast(rptLabAnalyzer.Controls(rptLabAnalyzer.Controls.Count - 1).Controls(0).FindControl("txtResultFormula"), HtmlInputText).Value.Trim

                    ' Values must follow the column order set in FillDataTable: description,
                    ' procedure code, group code, analyzer procedure code, sample code, send flag,
                    ' formula.
                    dt.Rows.Add(Val_Disp, ValPdCode, hidPgcode, ValEpcPdCode, ValEpcSmCode, ValEpcSendCode, ValEpcFormulaCode)
                    rptLabAnalyzer.DataSource = dt
                    rptLabAnalyzer.DataBind()
                    DirectCast(rptLabAnalyzer.Controls(rptLabAnalyzer.Controls.Count - 1).Controls(0).FindControl("txtProcedureName"), HtmlInputText).Focus()
                    hdnChanged.Value = "1"
                Else
                    RunScript("ShowError('Warning','Item already added');")
                    Exit Sub
                End If
            End If
            RunScript("SetDatatable('tblLabAnalyzer');")
        Catch ex As Exception
            _genFn.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            RunScript("ShowError('Error','Failed to Add/Remove Data.');")
        End Try
    End Sub


    ''' <summary>
    ''' This Event handles the click event of save button
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Sub btSave_Click(sender As Object, e As EventArgs) Handles btSave.Click
        ' Saving under the placeholder value "0" is refused before any DTO is built.
        If ddlAnalyzer.SelectedValue = "0" Then
            RunScript("ShowError('Warning','Select any Analyzer'); $('#ddlAnalyzer').focus(); ")
            Exit Sub
        End If
        Save()
        RunScript("SetDatatable('tblLabAnalyzer');")
    End Sub
    ''' <summary>
    ''' This method is used to load saved equipment procedure details
    ''' </summary>
    ''' <remarks></remarks>
    Sub LoadSavedProcedures(ByVal Parameter As String)
        Dim dtLabAnalyzer As New DataTable
        Dim objAnalyzer As New Cylaza.Sysatro.CAS.Domain.TestMappingBLL
        dtLabAnalyzer = objAnalyzer.GetEquipmentProcedureMapping(Parameter)
        rptLabAnalyzer.DataSource = dtLabAnalyzer
        rptLabAnalyzer.DataBind()
    End Sub
    ''' <summary>
    ''' This method is used to load all labanalyzer types
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub LoadLabAnalyzers()
        Try
            Dim dtLabAnalyzer As New DataTable
            Dim objAnalyzer As New Cylaza.Sysatro.CAS.Domain.TestMappingBLL
            dtLabAnalyzer = objAnalyzer.GetLabAnalyzers()
            Dim li As New ListItem("--Select--", "0")
            If dtLabAnalyzer.Rows.Count > 0 Then
                ddlAnalyzer.DataSource = dtLabAnalyzer
                ddlAnalyzer.DataTextField = "EQ_NAME"
                ddlAnalyzer.DataValueField = "EQ_CODE"
                ddlAnalyzer.DataBind()
                ddlAnalyzer.Items.Insert(0, li)
            End If
        Catch ex As Exception
            _genFn.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            _genFn.RunScript(Me, "ShowError('Error','Oops Something went wrong !');", True)
        End Try
    End Sub

    ''' <summary>
    ''' This method is used to run Javascript
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub RunScript(ByVal Script As String)
        ScriptManager.RegisterClientScriptBlock(Me, Me.GetType(), DateTime.Now.ToString("yyyyMMddHHmmss") & Rnd(1500), Script, True)
    End Sub

    ''' <summary>
    ''' This method is used to fill data in the table
    ''' </summary>
    ''' <remarks></remarks>
    Private Function FillDataTable() As DataTable
        Dim dt As New DataTable
        Dim i As Integer
        dt.Columns.Add("PDC_DESC")
        dt.Columns.Add("PD_CODE")
        dt.Columns.Add("PG_CODE")
        dt.Columns.Add("EPC_PDCODE")
        dt.Columns.Add("EPC_SMCODE")
        dt.Columns.Add("EPC_SEND")
        dt.Columns.Add("EPC_FORMULA")
        'Getting these columns
        'PDC_DESC  PD_CODE PG_CODE EPC_PDCODE EPC_SMCODE EPC_SEND EPC_FORMULA
        Dim hidPgcode As HtmlInputHidden
        Dim hidPDcode As HtmlInputHidden
        Dim ValEpcPdCode As Label
        Dim ValEpcSendCode As Label
        Dim ValEpcFormulaCode As Label
        Dim ValEpcSmCode As Label
        Dim Val_Disp As Label
        Try
            For i = 0 To rptLabAnalyzer.Items.Count - 1
                Val_Disp = CType(rptLabAnalyzer.Items(i).FindControl("lblProcedureName"), Label)
                hidPDcode = CType(rptLabAnalyzer.Items(i).FindControl("hidProcedureCode"), HtmlInputHidden)
                hidPgcode = CType(rptLabAnalyzer.Items(i).FindControl("hidPGCode"), HtmlInputHidden)
                ValEpcPdCode = CType(rptLabAnalyzer.Items(i).FindControl("lblAnalyzerprocedureCode"), Label)
                ValEpcSmCode = CType(rptLabAnalyzer.Items(i).FindControl("lblAnalyzerSampleCode"), Label)
                ValEpcSendCode = CType(rptLabAnalyzer.Items(i).FindControl("lblSendtoAnalyzer"), Label)
                ValEpcFormulaCode = CType(rptLabAnalyzer.Items(i).FindControl("lblResultFormula"), Label)
                dt.Rows.Add(Val_Disp.Text, hidPDcode.Value, hidPgcode.Value, ValEpcPdCode.Text, ValEpcSmCode.Text, ValEpcSendCode.Text, ValEpcFormulaCode.Text)
            Next
            Return dt
        Catch ex As Exception
            _genFn.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            RunScript("ShowError('Error','Failed to Add/Remove Procedure.');")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' This method is used to save the data entered 
    ''' </summary>
    ''' <remarks></remarks>
    Private Function Save() As Boolean
        Try
            ' The disable and the later re-enable are registered in the same response, so the
            ' button ends up enabled on both the success path and the error path.
            RunScript("$('#btSave').attr('disabled', 'disabled');")
            Dim objTestMapping As New Cylaza.Sysatro.CAS.Domain.TestMappingBLL
            Dim allEquipmentProcedureDto As New List(Of TestMappingDto)
            Dim EquipmentProcedureDto As TestMappingDto
            Dim EquipmentCode As String = ddlAnalyzer.SelectedValue
            For i As Integer = 0 To rptLabAnalyzer.Items.Count - 1
                EquipmentProcedureDto = New TestMappingDto
                EquipmentProcedureDto.EqTypeCode = hidEqTypeCode.Value
                ' Every DTO carries the same analyzer code and the type code last stored in
                ' hidEqTypeCode.
                EquipmentProcedureDto.EqCode = EquipmentCode
                EquipmentProcedureDto.PdCode = TryCast(rptLabAnalyzer.Items(i).FindControl("hidProcedureCode"), HtmlInputHidden).Value
                EquipmentProcedureDto.PgCode = TryCast(rptLabAnalyzer.Items(i).FindControl("hidPGCode"), HtmlInputHidden).Value
                EquipmentProcedureDto.EpcPdCode = TryCast(rptLabAnalyzer.Items(i).FindControl("lblAnalyzerprocedureCode"), Label).Text.Trim
                EquipmentProcedureDto.EpcSmCode = TryCast(rptLabAnalyzer.Items(i).FindControl("lblAnalyzerSampleCode"), Label).Text.Trim
                EquipmentProcedureDto.EpcSend = TryCast(rptLabAnalyzer.Items(i).FindControl("lblSendtoAnalyzer"), Label).Text.Trim
                EquipmentProcedureDto.EpcFormula = TryCast(rptLabAnalyzer.Items(i).FindControl("lblResultFormula"), Label).Text.Trim
                allEquipmentProcedureDto.Add(EquipmentProcedureDto)
            Next
            ' The analyzer code is passed both here and inside each DTO, so an empty list still
            ' names the analyzer.
            objTestMapping.InsertEquipmentProcedureData(EquipmentCode, allEquipmentProcedureDto)

            RunScript("ShowError('Info','Data Saved');")
            RunScript("$('#btSave').removeAttr('disabled');")
            hdnChanged.Value = "0"
            'bind with procedures again
            LoadSavedProcedures(EquipmentCode)
            Return True
        Catch ex As Exception
            _genFn.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            RunScript("ShowError('Error','Failed to Save .');")
            RunScript("$('#btSave').removeAttr('disabled');")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A shared page method for the procedure search box. It returns an empty string when nothing
    ''' matches, a ul of links otherwise, and "0" when any step throws.
    ''' </summary>
    <System.Web.Services.WebMethod()> _
    Public Shared Function LoadData(ByVal x As System.Collections.Generic.Dictionary(Of String, String)) As String
        Dim str As New System.Text.StringBuilder
        str.Append("")
        Dim result As String
        Try
            Dim objTestMapping As New Cylaza.Sysatro.CAS.Domain.TestMappingBLL
            Dim dtTestMapping As New DataTable
            Dim searchWord As String
            searchWord = x.Item("Word")
            ' The search is scoped by the session's HoCode value, trimmed; a missing value becomes
            ' an empty string through CStr.
            dtTestMapping = objTestMapping.GetProceduresForMaping(x.Item("Word"), Trim(CStr(HttpContext.Current.Session("HoCode"))))

            If dtTestMapping.Rows.Count > 0 Then str.AppendLine("<ul>")
            For Each Row As DataRow In dtTestMapping.Rows
                ' Each link passes description, procedure code and group code to InsertWord; the
                ' visible text is HTML-encoded first, and the search word is encoded the same way
                ' so the two compare alike in HighlightWord.
                str.AppendLine("<li><a href=""javascript:InsertWord('" & ScriptArgument(Row("PDC_DESC")) & "','" & ScriptArgument(Row("PD_CODE")) & "','" & ScriptArgument(Row("PG_CODE")) & "');"">" & GenFunction.HighlightWord(HttpUtility.HtmlEncode(Row("PDC_DESC").ToString()), HttpUtility.HtmlEncode(searchWord), "") & "</a></li>")
            Next
            If dtTestMapping.Rows.Count > 0 Then str.AppendLine("</ul>")
            result = str.ToString
        Catch ex As Exception
            result = "0"
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Encodes a value for a single-quoted JavaScript argument inside a javascript: href. The
    ''' attribute is HTML-decoded first, then URL-decoded, then run as script, so the steps are
    ''' applied in reverse: escape for JavaScript, then turn % into %25, then encode for the
    ''' attribute. For example, 50% becomes 50%25 and decodes back to 50%.
    ''' </summary>
    Private Shared Function ScriptArgument(ByVal value As Object) As String
        ' Null and DBNull both become an empty argument, not a failure.
        Dim text As String = If(value Is Nothing OrElse IsDBNull(value), "", value.ToString())
        Return HttpUtility.HtmlAttributeEncode(HttpUtility.JavaScriptStringEncode(text).Replace("%", "%25"))
    End Function

End Class
