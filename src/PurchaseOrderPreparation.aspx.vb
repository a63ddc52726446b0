Imports System.Web.UI
Imports System.Data
Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.CAS.Core
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.Page
Imports System.Text.RegularExpressions
Imports System.Web

''' <summary>
''' Code-behind for a pharmacy store purchase-order preparation page. It builds a list of items to
''' order from stock figures and reorder levels, lets the user enter quantities, suppliers and rates
''' per row, and saves the list through PharmacyStoreBLL. Shared web methods return HTML fragments
''' for autocomplete lists and per-item history popups.
''' </summary>
Public Class PharmacyStore_PurchaseOrderPreparation
    Inherits System.Web.UI.Page

    Protected WithEvents ScriptManager1 As Global.System.Web.UI.ScriptManager
    Protected WithEvents updateProgress1 As Global.System.Web.UI.UpdateProgress
    ''' <summary>
    ''' Receives the number that the save call hands back, so a later print step can refer to the
    ''' saved document.
    ''' </summary>
    Protected WithEvents hdnSavedInNo As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents cmbReordertype As Global.System.Web.UI.HtmlControls.HtmlSelect
    Protected WithEvents cmbPorderCalc As Global.System.Web.UI.HtmlControls.HtmlSelect
    Protected WithEvents chkReorderLevel As Global.System.Web.UI.HtmlControls.HtmlInputCheckBox
    Protected WithEvents txtMedCategory As Global.System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents hdnMedCategoryDesc As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnMedCategoryCode As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtmedGroup As Global.System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents hdnmedGroupDesc As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnmedGroupCode As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtGenComb As Global.System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents hdnGenCombDesc As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnGenCombCode As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents btnProcess As Global.System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents SpnPurchaseDays As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents hdnslno As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents rptOrderItems As Global.System.Web.UI.WebControls.Repeater
    Protected WithEvents cmdClose As Global.System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents cmdSave As Global.System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents btnPrint As Global.System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents btnNew As Global.System.Web.UI.HtmlControls.HtmlInputButton
    ''' <summary>
    ''' The hidden fields from here down mirror the user's selections. They are filled by
    ''' IntialsControls and read by InitializeOrderItemsRepeater and SavePOprep, so the list and the
    ''' save use the settings captured at the last Process or first load, not whatever the dropdowns
    ''' show now.
    ''' </summary>
    Protected WithEvents hidOrderType As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidOutlet As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidOrderCalc As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidSelectedDate As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' Holds "Y" when the reorder-level checkbox was ticked and "N" otherwise. It decides both the
    ''' data query and whether items with zero need are listed.
    ''' </summary>
    Protected WithEvents hidchkStatusReorder As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' Holds the DirectPO query value, or "Y" when the query string has none. It is compared
    ''' case-insensitively against "y" to choose direct-PO behaviour.
    ''' </summary>
    Protected WithEvents hidchkStatusDirectPO As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents DivPrintDetails As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents UpdatePanel1 As Global.System.Web.UI.UpdatePanel
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    ''' <summary>
    ''' Helper used for the session check, error logging, client script injection and date
    ''' formatting and parsing on every request.
    ''' </summary>
    Dim _genfun As New GenFunction
    ''' <summary>
    ''' Shared by Page_Load and InitializeOrderItemsRepeater. Other methods create their own
    ''' PharmacyStoreBLL instances.
    ''' </summary>
    Dim _PSBLL As New Cylaza.Mediware.CAS.Domain.PharmacyStoreBLL
    ''' <summary>
    ''' The session check runs on every request, postbacks included. The list is built only on the
    ''' first GET; later rebuilds come from the Process and New buttons.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        _genfun.CheckSession()
        If Not Page.IsPostBack Then
            Try
                ' Order matters: IntialsControls must fill the hidden fields first, because
                ' InitializeOrderItemsRepeater reads its mode, level type and calculation type
                ' from them.
                IntialsControls()
                InitializeOrderItemsRepeater()

                Dim _dtPSParameters As New DataTable

                ' Purchase parameters are looked up by the session's store counter and HoCode.
                ' Only the first returned row is used.
                _dtPSParameters = _PSBLL.GetPurchaseOrderParameters(Session("StoreCounter"), Session("HoCode"))

                If _dtPSParameters.Rows.Count > 0 Then
                    SpnPurchaseDays.InnerText = _dtPSParameters.Rows(0).Item("PSN_PURISSDAYS")

                Else
                    ' Fallback shown when no parameter row exists for this store.
                    SpnPurchaseDays.InnerText = "5"
                End If

            Catch ex As Exception
                _genfun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
                ' On a load failure the page shows a warning and then closes the jQuery UI dialog
                ' on the parent window, so the page expects to be hosted inside that dialog.
                _genfun.RunScript(Me, "ShowError('Warning','Load error');  window.parent.$('#CallingPageDiv').dialog('close');", False)

            End Try
        End If
    End Sub

#Region "FUnctions"
    ''' <summary>
    ''' Builds the order-line table, stores it in Session("OrderItems") and binds it to the
    ''' repeater. Any exception is logged and turns into a False return; callers ignore the return
    ''' value, so a failure leaves the previous binding in place.
    ''' </summary>
    Private Function InitializeOrderItemsRepeater() As Boolean
        Try
            Dim _dtOrderItems As New DataTable
            Dim _dtOrderItemsFinal As New DataTable
            Dim _sno As Integer = 0
            Dim _dtIssuedData As New DataTable
            Dim _dtIssuedDataSelected As New DataTable
            Dim _dtLastPurchaseDetails As New DataTable
            Dim _dtLastPurchaseDetailsSelected As New DataTable
            ' The financial year for today's date is stamped on every row's FinYear column.
            Dim _financialYear = New Cylaza.Mediware.CAS.Domain.SettingsBLL().GetFinancialYear(DateTime.Now.Date)
            Dim _DateTimeNow As New DateTime
            Dim _QOH As Integer
            Dim _ReOrdqty As Integer
            ' Formats the current time as "dd/MM/yyyy HH:mm:ss" and converts that text back into
            ' _DateTimeNow, giving a timestamp at whole-second precision for the order-data query.
            _genfun.ConvertToDate(_genfun.GetDateString(DateTime.Now, "dd/MM/yyyy HH:mm:ss"), _DateTimeNow, "dd/MM/yyyy HH:mm:ss")

            ' Fetched once for all items and later filtered by IT_CODE to find an existing manual
            ' order number (ORN_MANUAL) for each item.
            _dtIssuedData = New Cylaza.Mediware.CAS.Domain.PharmacyStoreBLL().GetDateWiseOrderData(_DateTimeNow, "")

            ' All last-purchase rows are loaded in one call and then filtered per item, instead of
            ' querying once per item.
            _dtLastPurchaseDetails = New Cylaza.Mediware.CAS.Domain.PharmacyStoreBLL().GetLastPurchaseDetails()

            ' Columns are added by name only, so every column has the String data type. This is
            ' why the sort further down parses Slno back into an integer.
            _dtOrderItemsFinal.Columns.Add("Slno")
            _dtOrderItemsFinal.Columns.Add("Category")
            _dtOrderItemsFinal.Columns.Add("ItemName")
            _dtOrderItemsFinal.Columns.Add("ItemCode")
            _dtOrderItemsFinal.Columns.Add("ItemAlias")
            _dtOrderItemsFinal.Columns.Add("FinYear")
            _dtOrderItemsFinal.Columns.Add("CMCODE")
            _dtOrderItemsFinal.Columns.Add("MFCODE")
            _dtOrderItemsFinal.Columns.Add("MCCODE")
            _dtOrderItemsFinal.Columns.Add("Pending")
            _dtOrderItemsFinal.Columns.Add("SQOH")
            _dtOrderItemsFinal.Columns.Add("OQOH")
            _dtOrderItemsFinal.Columns.Add("RminLvl")
            _dtOrderItemsFinal.Columns.Add("RmedLvl")
            _dtOrderItemsFinal.Columns.Add("RmaxLvl")
            _dtOrderItemsFinal.Columns.Add("Lvl")
            _dtOrderItemsFinal.Columns.Add("PDNrate")
            _dtOrderItemsFinal.Columns.Add("ORNfree")
            _dtOrderItemsFinal.Columns.Add("ORNreOrder")
            _dtOrderItemsFinal.Columns.Add("ReordLevel")
            _dtOrderItemsFinal.Columns.Add("ReOrderDate")
            _dtOrderItemsFinal.Columns.Add("ReqQty")
            _dtOrderItemsFinal.Columns.Add("OrderQty")
            _dtOrderItemsFinal.Columns.Add("FreeQty")
            _dtOrderItemsFinal.Columns.Add("PurRate")
            _dtOrderItemsFinal.Columns.Add("SupplierName")
            _dtOrderItemsFinal.Columns.Add("SupplierCode")
            _dtOrderItemsFinal.Columns.Add("PendingPo")

            ' Two query modes. In reorder-level mode the category, group and generic filters are
            ' sent blank and the reorder type is sent uppercased. In filter mode the three
            ' selected codes are sent and the type is blank.
            If (Trim(hidchkStatusReorder.Value) = "Y") Then
                _dtOrderItems = _PSBLL.GetOrderPrepData(Trim(Session("StoreCounter")), hidchkStatusReorder.Value, "", "", "", cmbReordertype.Value.ToUpper)
            Else
                _dtOrderItems = _PSBLL.GetOrderPrepData(Trim(Session("StoreCounter")), hidchkStatusReorder.Value, hdnMedCategoryCode.Value, hdnmedGroupCode.Value, hdnGenCombCode.Value, "")
            End If
            ' Makes the IT_CODE lookups with Select below match case-sensitively.
            _dtLastPurchaseDetails.CaseSensitive = True
            _dtOrderItems.CaseSensitive = True
            If _dtOrderItems.Rows.Count > 0 Then
                For _rowIndex = 0 To _dtOrderItems.Rows.Count - 1

                    Dim _row = _dtOrderItemsFinal.NewRow
                    ' The level type picks which level column feeds the reorder quantity: "min"
                    ' uses ITN_REMINLVL, "max" uses ITN_REMAXLVL, and any other value, including
                    ' empty, uses ITN_REMEDLVL. Only the matching one of RminLvl, RmedLvl or
                    ' RmaxLvl is filled; the other two stay DBNull.
                    If LCase(Trim(hidOrderType.Value)) = "min" Then
                        ' CInt throws on DBNull or non-numeric data. That exception reaches the
                        ' outer Catch and aborts the whole list, not just this item.
                        _ReOrdqty = CInt(_dtOrderItems.Rows(_rowIndex).Item("ITN_REMINLVL"))
                        _row.Item("RminLvl") = _ReOrdqty

                        _row.Item("Lvl") = _ReOrdqty
                        _row.Item("ReordLevel") = _ReOrdqty
                    ElseIf LCase(Trim(hidOrderType.Value)) = "max" Then
                        _ReOrdqty = CInt(_dtOrderItems.Rows(_rowIndex).Item("ITN_REMAXLVL"))
                        _row.Item("RmaxLvl") = _ReOrdqty
                        _row.Item("Lvl") = _ReOrdqty
                        _row.Item("ReordLevel") = _ReOrdqty
                    Else
                        _ReOrdqty = CInt(_dtOrderItems.Rows(_rowIndex).Item("ITN_REMEDLVL"))
                        _row.Item("RmedLvl") = _ReOrdqty
                        _row.Item("Lvl") = _ReOrdqty
                        _row.Item("ReordLevel") = _ReOrdqty
                    End If


                    ' PHA_STOCK becomes OQOH, shown as outlet quantity. ITN_QOH becomes SQOH,
                    ' shown as store quantity.
                    _QOH = CInt(_dtOrderItems.Rows(_rowIndex).Item("PHA_STOCK"))
                    Dim _ornReorder As Double = 0
                    ' With calculation "s" only the store quantity is subtracted from the level;
                    ' otherwise both quantities are. Example: level 100, PHA_STOCK 30, ITN_QOH 20
                    ' gives 80 under "s" and 50 otherwise.
                    If LCase(Trim(hidOrderCalc.Value)) = "s" Then
                        _ornReorder = (_ReOrdqty - Val(_dtOrderItems.Rows(_rowIndex).Item("ITN_QOH")))
                    Else
                        _ornReorder = (_ReOrdqty - _QOH) - Val(_dtOrderItems.Rows(_rowIndex).Item("ITN_QOH"))
                    End If

                    ' Negative needs are clamped to zero. Example: level 40 with stocks 30 and 20
                    ' gives -10, which becomes 0.
                    If (_ornReorder < 0) Then
                        _ornReorder = 0
                    End If
                    Dim buildOrder As Boolean = False

                    ' In reorder-level mode only items with a positive need are listed. In filter
                    ' mode every returned item is listed, even when its need is zero.
                    If LCase(Trim(hidchkStatusReorder.Value)) = "y" Then
                        If _ornReorder > 0 Then
                            buildOrder = True
                        End If
                    Else
                        buildOrder = True
                    End If


                    ' Reset for each item so one item's order number cannot carry over to the
                    ' next.
                    Dim _orderNumber As Long = 0

                    If buildOrder Then

                        _row.Item("ItemCode") = _dtOrderItems.Rows(_rowIndex).Item("IT_CODE")
                        _row.Item("ItemName") = _dtOrderItems.Rows(_rowIndex).Item("ITC_DESC")
                        _row.Item("ReOrderDate") = Trim(hidSelectedDate.Value)
                        _row.Item("CMCODE") = _dtOrderItems.Rows(_rowIndex).Item("CM_CODE")
                        _row.Item("ItemAlias") = _dtOrderItems.Rows(_rowIndex).Item("ITC_ALIAS")
                        _row.Item("Category") = _dtOrderItems.Rows(_rowIndex).Item("MCC_ALIAS")
                        ' FormatNumber here gives two decimals, a leading zero, parentheses for
                        ' negatives and no digit grouping. Example: 1234.5 becomes "1234.50" and
                        ' -3 becomes "(3.00)".
                        _row.Item("SQOH") = FormatNumber(_dtOrderItems.Rows(_rowIndex).Item("ITN_QOH"), 2, TriState.True, TriState.True, TriState.False)
                        _row.Item("FinYear") = Trim(_financialYear)

                        ' Cleared for each item so an earlier item's match is not reused when this
                        ' item has none.
                        _dtIssuedDataSelected = New DataTable
                        If _dtIssuedData.Rows.Count > 0 Then

                            If _dtIssuedData.Select("IT_CODE='" & Trim(_dtOrderItems.Rows(_rowIndex).Item("IT_CODE")) & "'").Count > 0 Then
                                _dtIssuedDataSelected = _dtIssuedData.Select("IT_CODE='" & Trim(_dtOrderItems.Rows(_rowIndex).Item("IT_CODE")) & "'").CopyToDataTable()
                            End If

                            If _dtIssuedDataSelected.Rows.Count > 0 Then
                                ' Only the first matching row counts. Val turns text that is not
                                ' numeric into 0, which leaves the item marked not pending.
                                If Not IsDBNull(_dtIssuedDataSelected.Rows(0).Item("ORN_MANUAL")) Then
                                    _orderNumber = Val(Trim(_dtIssuedDataSelected.Rows(0).Item("ORN_MANUAL")))
                                End If

                            End If

                        End If
                        ' Pending is "Y" only when a positive manual order number exists for the
                        ' item and the page is in direct-PO mode.
                        If _orderNumber > 0 AndAlso LCase(Trim(hidchkStatusDirectPO.Value)) = "y" Then
                            _row.Item("Pending") = "Y"
                        Else
                            _row.Item("Pending") = "N"
                        End If
                        ' PendingPo flags items that the order-prep data reports as having open
                        ' purchase orders.
                        If _dtOrderItems.Rows(_rowIndex).Item("pendingPoCount") > 0 Then
                            _row.Item("PendingPo") = "Y"
                        Else
                            _row.Item("PendingPo") = "N"
                        End If
                        _row.Item("OQOH") = FormatNumber(_QOH, 2, TriState.True, TriState.True, TriState.False)


                        ' A fresh table for each item. Its case-sensitivity is set because
                        ' CopyToDataTable replaces it only when rows match.
                        _dtLastPurchaseDetailsSelected = New DataTable
                        _dtLastPurchaseDetailsSelected.CaseSensitive = True
                        If _dtLastPurchaseDetails.Select("IT_CODE='" & Trim(_dtOrderItems.Rows(_rowIndex).Item("IT_CODE")) & "'").Count > 0 Then
                            _dtLastPurchaseDetailsSelected = _dtLastPurchaseDetails.Select("IT_CODE='" & Trim(_dtOrderItems.Rows(_rowIndex).Item("IT_CODE")) & "'").CopyToDataTable()
                        End If

                        ' Defaults to 0 rate and 0 free quantity when the item has no purchase
                        ' history. The supplier columns then stay DBNull, so the user must pick a
                        ' supplier before saving.
                        _row.Item("ORNfree") = 0
                        _row.Item("PDNrate") = 0
                        If _dtLastPurchaseDetailsSelected.Rows.Count > 0 Then
                            _row.Item("PDNrate") = _dtLastPurchaseDetailsSelected.Rows(0).Item("PDN_RATE")
                            _row.Item("ORNfree") = _dtLastPurchaseDetailsSelected.Rows(0).Item("PDN_FREE")
                            _row.Item("SupplierCode") = _dtLastPurchaseDetailsSelected.Rows(0).Item("SU_CODE")
                            _row.Item("SupplierName") = _dtLastPurchaseDetailsSelected.Rows(0).Item("SUC_NAME")
                        End If


                        ' The raw need is kept in ORNreOrder for the save path and the generic
                        ' popup. ReqQty holds the same value formatted for display.
                        _row.Item("ORNreOrder") = _ornReorder
                        _row.Item("ReqQty") = FormatNumber(_ornReorder, 2, TriState.True, TriState.True, TriState.False)

                        ' Order quantity always starts at zero. Rows count toward validation and
                        ' saving only after the user enters a positive value.
                        _row.Item("OrderQty") = FormatNumber(0, 2, TriState.True, TriState.True, TriState.False)
                        _row.Item("FreeQty") = FormatNumber(_row.Item("ORNfree"), 2, TriState.True, TriState.True, TriState.False)
                        _row.Item("PurRate") = FormatNumber(_row.Item("PDNrate"), 2, TriState.True, TriState.True, TriState.False)

                        ' Serial numbers go only to rows that are kept, so they run 1, 2, 3… with
                        ' no gaps.
                        _sno = _sno + 1
                        _row.Item("Slno") = _sno
                        _dtOrderItemsFinal.Rows.Add(_row)
                    End If


                Next
            End If
            ' Slno is parsed to Integer so that "10" sorts after "9". Text that fails to parse
            ' sorts first through Integer.MinValue, and SupplierName and ItemName only break ties.
            ' The Count guard is needed because CopyToDataTable throws on an empty sequence.
            If _dtOrderItemsFinal.Rows.Count > 0 Then _dtOrderItemsFinal = _dtOrderItemsFinal.AsEnumerable().OrderBy(Function(row) _
 If(Integer.TryParse(row.Field(Of String)("Slno"), 0) = True, Integer.Parse(row.Field(Of String)("Slno")), Integer.MinValue) _
).ThenBy(Function(row) row.Field(Of String)("SupplierName") _
).ThenBy(Function(row) row.Field(Of String)("ItemName")).CopyToDataTable()
            ' This session copy is what getItemsInSameGenericInCurrentList searches, so it always
            ' reflects the most recent build.
            Session("OrderItems") = _dtOrderItemsFinal
            rptOrderItems.DataSource = _dtOrderItemsFinal
            ' Rebinding replaces the repeater rows, so any quantities, suppliers or rates typed
            ' into the previous list are discarded.
            rptOrderItems.DataBind()

            Return True
        Catch ex As Exception
            _genfun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Copies the current dropdown and checkbox state into the hidden fields that drive the list
    ''' build and the save.
    ''' </summary>
    Public Sub IntialsControls()

        hidOrderType.Value = cmbReordertype.Value
        hidOrderCalc.Value = cmbPorderCalc.Value
        If chkReorderLevel.Checked Then
            hidchkStatusReorder.Value = "Y"
        Else
            hidchkStatusReorder.Value = "N"
        End If

        ' Reads DirectPO from the query string or form. When it is absent the page defaults to
        ' "Y"; any supplied value is kept exactly as given.
        Dim _request = CStr(Request("DirectPO"))

        If (IsNothing(_request)) Then
            hidchkStatusDirectPO.Value = "Y"
        Else
            hidchkStatusDirectPO.Value = _request
        End If
    End Sub
#End Region

#Region "WebMethod"
    ''' <summary>
    ''' Page method for autocomplete. It reads "Type", "sFilter" and "CtrlId" from paramData and
    ''' returns an HTML &lt;ul&gt; of matches whose links call client-side Insert… functions. An
    ''' unknown Type returns an empty string. A missing key or any other failure is logged and
    ''' returns "Initializing Error".
    ''' </summary>
    <System.Web.Services.WebMethod()> _
    Public Shared Function LoadAjax(ByVal paramData As Dictionary(Of String, String)) As String
        Dim _gen As New GenFunction

        Dim _dt As New DataTable
        Dim _PSBLL As New Cylaza.Mediware.CAS.Domain.PharmacyStoreBLL
        Dim sb As New System.Text.StringBuilder()
        _gen.CheckSession()
        Try
            Select Case paramData("Type")
                ' The count is checked before each item is appended, so at most 51 suppliers are
                ' emitted (counts 0 to 50). The other lookups are not capped.
                Case "Supplier"
                    _dt = _PSBLL.GetSupplierDetails(Trim(paramData("sFilter")))

                    If _dt.Rows.Count > 0 Then

                        sb.AppendLine("<Ul style='white-space: nowrap;'>")
                        Dim _count As Integer = 0
                        For Each _row As DataRow In _dt.Rows
                            If _count > 50 Then
                                Exit For
                            End If


                            ' The name is JavaScript-encoded and then attribute-encoded because it
                            ' sits inside a JS string inside an HTML attribute. For highlighting,
                            ' the filter is HTML-encoded and regex-escaped so it matches the
                            ' encoded text literally. "$" is doubled so the replacement treats it
                            ' as a literal, and the match ignores case while showing the filter's
                            ' own casing.
                            sb.AppendLine("<li title='" & HttpUtility.HtmlAttributeEncode(StrConv(_row.Item("SUC_NAME"), VbStrConv.ProperCase)) & "' ><a  href='javascript:void(0)' onclick=""javascript:InsertSupplier('" & HttpUtility.HtmlAttributeEncode(HttpUtility.JavaScriptStringEncode(StrConv(_row.Item("SUC_NAME"), VbStrConv.ProperCase))) & "','" & _row.Item("SU_CODE") & "', '" & HttpUtility.HtmlAttributeEncode(HttpUtility.JavaScriptStringEncode(Trim(paramData("CtrlId")))) & "');"">" & Regex.Replace(HttpUtility.HtmlEncode(StrConv(_row.Item("SUC_NAME"), VbStrConv.ProperCase)), Regex.Escape(HttpUtility.HtmlEncode(paramData("sFilter"))), "<span style='color:red'>" & HttpUtility.HtmlEncode(paramData("sFilter")).Replace("$", "$$") & "</span>", RegexOptions.IgnoreCase) & "</a></li>")
                            _count = _count + 1
                        Next
                        sb.AppendLine("</Ul>")
                    Else
                        sb.AppendLine("<Ul>")
                        ' An empty result still returns a one-item list carrying the "No Data
                        ' Found" message.
                        sb.AppendLine("<li><a><span style='color:red'>No Data Found</span></a><li>")
                        sb.AppendLine("</Ul>")
                    End If
                ' Medicine groups show "description (alias)" in proper case, but the title and the
                ' inserted value carry only the description. The highlight text is the filter
                ' converted to proper case.
                Case "MedGroup"
                    _dt = _PSBLL.GetMedicineGroups(Trim(paramData("sFilter")))

                    If _dt.Rows.Count > 0 Then

                        sb.AppendLine("<Ul style='white-space: nowrap;'>")
                        For Each _row As DataRow In _dt.Rows


                            sb.AppendLine("<li title='" & HttpUtility.HtmlAttributeEncode(StrConv(_row.Item("MGC_DESC"), VbStrConv.ProperCase)) & "' ><a  href='javascript:void(0)' onclick=""javascript:InsertMedGroup('" & HttpUtility.HtmlAttributeEncode(HttpUtility.JavaScriptStringEncode(StrConv(_row.Item("MGC_DESC"), VbStrConv.ProperCase))) & "','" & _row.Item("MG_CODE") & "', '" & HttpUtility.HtmlAttributeEncode(HttpUtility.JavaScriptStringEncode(Trim(paramData("CtrlId")))) & "');"">" & Regex.Replace(HttpUtility.HtmlEncode(StrConv(_row.Item("MGC_DESC") & " (" & _row.Item("MGC_ALIAS") & ")", VbStrConv.ProperCase)), Regex.Escape(HttpUtility.HtmlEncode(paramData("sFilter"))), "<span style='color:red'>" & HttpUtility.HtmlEncode(StrConv(paramData("sFilter"), VbStrConv.ProperCase)).Replace("$", "$$") & "</span>", RegexOptions.IgnoreCase) & "</a></li>")

                        Next
                        sb.AppendLine("</Ul>")
                    Else
                        sb.AppendLine("<Ul>")
                        sb.AppendLine("<li><a><span style='color:red'>No Data Found</span></a><li>")
                        sb.AppendLine("</Ul>")
                    End If
                ' Same pattern as the groups, using MCC_DESC, MCC_ALIAS and MC_CODE, with links
                ' that call InsertMedCategory.
                Case "MedCategory"
                    _dt = _PSBLL.GetMedicineCategory(Trim(paramData("sFilter")))

                    If _dt.Rows.Count > 0 Then

                        sb.AppendLine("<Ul style='white-space: nowrap;'>")

                        For Each _row As DataRow In _dt.Rows


                            sb.AppendLine("<li title='" & HttpUtility.HtmlAttributeEncode(StrConv(_row.Item("MCC_DESC"), VbStrConv.ProperCase)) & "' ><a  href='javascript:void(0)' onclick=""javascript:InsertMedCategory('" & HttpUtility.HtmlAttributeEncode(HttpUtility.JavaScriptStringEncode(StrConv(_row.Item("MCC_DESC"), VbStrConv.ProperCase))) & "','" & _row.Item("MC_CODE") & "', '" & HttpUtility.HtmlAttributeEncode(HttpUtility.JavaScriptStringEncode(Trim(paramData("CtrlId")))) & "');"">" & Regex.Replace(HttpUtility.HtmlEncode(StrConv(_row.Item("MCC_DESC") & " (" & _row.Item("MCC_ALIAS") & ")", VbStrConv.ProperCase)), Regex.Escape(HttpUtility.HtmlEncode(paramData("sFilter"))), "<span style='color:red'>" & HttpUtility.HtmlEncode(StrConv(paramData("sFilter"), VbStrConv.ProperCase)).Replace("$", "$$") & "</span>", RegexOptions.IgnoreCase) & "</a></li>")
                        Next
                        sb.AppendLine("</Ul>")
                    Else
                        sb.AppendLine("<Ul>")
                        sb.AppendLine("<li><a><span style='color:red'>No Data Found</span></a><li>")
                        sb.AppendLine("</Ul>")
                    End If
                ' The Type value must match "GenComB" exactly, since Select Case compares strings
                ' with case. Rows come from GetGeneric, and the links call InsertGenComb.
                Case "GenComB"

                    _dt = _PSBLL.GetGeneric(Trim(paramData("sFilter")))

                    If _dt.Rows.Count > 0 Then

                        sb.AppendLine("<Ul style='white-space: nowrap;'>")

                        For Each _row As DataRow In _dt.Rows


                            sb.AppendLine("<li title='" & HttpUtility.HtmlAttributeEncode(StrConv(_row.Item("CMC_DESC"), VbStrConv.ProperCase)) & "' ><a  href='javascript:void(0)' onclick=""javascript:InsertGenComb('" & HttpUtility.HtmlAttributeEncode(HttpUtility.JavaScriptStringEncode(StrConv(_row.Item("CMC_DESC"), VbStrConv.ProperCase))) & "','" & _row.Item("CM_CODE") & "', '" & HttpUtility.HtmlAttributeEncode(HttpUtility.JavaScriptStringEncode(Trim(paramData("CtrlId")))) & "');"">" & Regex.Replace(HttpUtility.HtmlEncode(StrConv(_row.Item("CMC_DESC") & " (" & _row.Item("CMC_ALIAS") & ")", VbStrConv.ProperCase)), Regex.Escape(HttpUtility.HtmlEncode(paramData("sFilter"))), "<span style='color:red'>" & HttpUtility.HtmlEncode(StrConv(paramData("sFilter"), VbStrConv.ProperCase)).Replace("$", "$$") & "</span>", RegexOptions.IgnoreCase) & "</a></li>")
                        Next
                        sb.AppendLine("</Ul>")
                    Else
                        sb.AppendLine("<Ul>")
                        sb.AppendLine("<li><a><span style='color:red'>No Data Found</span></a><li>")
                        sb.AppendLine("</Ul>")
                    End If

            End Select

            Return sb.ToString

        Catch ex As Exception
            _gen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            Return "Initializing Error"
        End Try
    End Function
    ''' <summary>
    ''' Loads the full supplier list with an empty filter and checks every repeater row whose order
    ''' quantity is positive: the supplier name and code must be present, the code must exist in
    ''' that list, and the rate must be above zero. It stops at the first failing row with a warning
    ''' and sets focus on the field at fault.
    ''' </summary>
    Private Function ValidateEntries() As Boolean
        Dim _dtSupplier As New DataTable
        _dtSupplier = New Cylaza.Mediware.CAS.Domain.PharmacyStoreBLL().GetSupplierDetails("")
        Dim _IsValidData As Boolean = False
        ' Rows with zero, blank or non-numeric quantities are skipped entirely, because Val
        ' returns 0 for them. Their supplier and rate are never checked.
        For _RowCount = 0 To rptOrderItems.Items.Count - 1
            If Val(Trim(CType(rptOrderItems.Items(_RowCount).FindControl("txtOrderQty"), HtmlInputText).Value)) > 0 Then


                ' Set once any row has a positive quantity. It drives the final "no valid order
                ' quantity" warning.
                If Not _IsValidData Then
                    _IsValidData = True
                End If
                If Len(Trim(CType(rptOrderItems.Items(_RowCount).FindControl("txtSupplierName"), HtmlInputText).Value)) = 0 OrElse _
                        Len(Trim(CType(rptOrderItems.Items(_RowCount).FindControl("hidSupplierCode"), HtmlInputHidden).Value)) = 0 Then
                    _genfun.RunScript(Me, "ShowError('Warning','Supplier cannot be blank');", False)
                    CType(rptOrderItems.Items(_RowCount).FindControl("txtSupplierName"), HtmlInputText).Focus()
                    ' Only the blank-supplier case adds the Mandatory class. An unknown supplier
                    ' code gets focus but no class.
                    CType(rptOrderItems.Items(_RowCount).FindControl("txtSupplierName"), HtmlInputText).Attributes.Add("Class", "Mandatory")
                    Return False
                End If

                ' The code must match an SU_CODE in the full supplier list exactly, which catches
                ' a name that was typed without picking from the list.
                If _dtSupplier.Select("SU_CODE='" & Trim(CType(rptOrderItems.Items(_RowCount).FindControl("hidSupplierCode"), HtmlInputHidden).Value) & "'").Count <= 0 Then
                    _genfun.RunScript(Me, "ShowError('Warning','Invalid supplier, please re-select');", False)
                    CType(rptOrderItems.Items(_RowCount).FindControl("txtSupplierName"), HtmlInputText).Focus()
                    Return False
                End If

                If Not Val(Trim(CType(rptOrderItems.Items(_RowCount).FindControl("txtPurRate"), HtmlInputText).Value)) > 0 Then
                    _genfun.RunScript(Me, "ShowError('Warning','Invalid purchase rate');", False)
                    CType(rptOrderItems.Items(_RowCount).FindControl("txtPurRate"), HtmlInputText).Focus()
                    Return False
                End If
            End If
        Next
        ' Reached only when no row failed. It fails when no row had a positive quantity.
        If Not _IsValidData Then
            _genfun.RunScript(Me, "ShowError('Warning','No valid order quantity found against any item');", False)
            Return False
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' Builds one POprepIndentPODto per row with a positive quantity and sends the whole list, with
    ''' the direct-PO flag, to PharmacyStoreBLL.SavePOprep, which also fills _poNumber. On success
    ''' the number is kept and the buttons switch to print/new. A False result or an empty list is
    ''' thrown, logged, shown as "Save failed", and re-enables Save.
    ''' </summary>
    Private Sub SavePOprep()
        Try
            Dim _lstPOPdata As New List(Of POprepIndentPODto)
            Dim _finanacialyear = New Cylaza.Mediware.CAS.Domain.SettingsBLL().GetFinancialYear(DateTime.Now.Date)
            ' One flag, taken from the hidden field, applies to every row in the batch.
            Dim _directPO As Boolean = False
            If (LCase(Trim(hidchkStatusDirectPO.Value))) = "y" Then
                _directPO = True
            Else
                _directPO = False
            End If
            Dim _DateTimeNow As New DateTime
            ' One whole-second timestamp is shared by every row in the batch, the same way as in
            ' the list build.
            _genfun.ConvertToDate(_genfun.GetDateString(DateTime.Now, "dd/MM/yyyy HH:mm:ss"), _DateTimeNow, "dd/MM/yyyy HH:mm:ss")
            For _RowCount = 0 To rptOrderItems.Items.Count - 1
                If Val(Trim(CType(rptOrderItems.Items(_RowCount).FindControl("txtOrderQty"), HtmlInputText).Value)) > 0 Then

                    Dim _pharmstoreObj As New POprepIndentPODto

                    ' Serial and document numbers are left empty here; this code only assembles
                    ' the row data.
                    _pharmstoreObj.INMslno = ""
                    _pharmstoreObj.INMno = ""
                    _pharmstoreObj.INMdate = _DateTimeNow
                    _pharmstoreObj.INMoucode = UCase(Trim(hidOutlet.Value))
                    _pharmstoreObj.INMtype = "S"
                    _pharmstoreObj.INMremarks = ""
                    _pharmstoreObj.INMcancel = "N"
                    _pharmstoreObj.INMuser = Trim(Session("UserCode"))
                    _pharmstoreObj.INMstore = Trim(Session("StoreCounter"))
                    ' INMmark, INDmark and INDmarkLevel all mirror the direct-PO flag as "Y" or
                    ' "N".
                    If _directPO Then
                        _pharmstoreObj.INMmark = "Y"
                    Else
                        _pharmstoreObj.INMmark = "N"
                    End If
                    _pharmstoreObj.INMfinyear = Trim(_finanacialyear)

                    _pharmstoreObj.INMmhcode = Trim(Session("HoCode"))
                    _pharmstoreObj.INDslno = ""
                    _pharmstoreObj.INDitem = Trim(CType(rptOrderItems.Items(_RowCount).FindControl("hidItemCode"), HtmlInputHidden).Value)
                    ' INDqty, INDordQty and, in direct mode, ORmanual all take the same entered
                    ' order quantity through Val.
                    _pharmstoreObj.INDqty = Val(Trim(CType(rptOrderItems.Items(_RowCount).FindControl("txtOrderQty"), HtmlInputText).Value))

                    _pharmstoreObj.INDstore = Trim(Session("StoreCounter"))
                    If _directPO Then
                        _pharmstoreObj.INDmark = "Y"
                        _pharmstoreObj.INDmarkLevel = "Y"
                    Else
                        _pharmstoreObj.INDmark = "N"
                        _pharmstoreObj.INDmarkLevel = "N"
                    End If
                    _pharmstoreObj.INDsupplier = Trim(CType(rptOrderItems.Items(_RowCount).FindControl("hidSupplierCode"), HtmlInputHidden).Value)
                    _pharmstoreObj.INDrate = Val(Trim(CType(rptOrderItems.Items(_RowCount).FindControl("txtPurRate"), HtmlInputText).Value))
                    _pharmstoreObj.INDordQty = Val(Trim(CType(rptOrderItems.Items(_RowCount).FindControl("txtOrderQty"), HtmlInputText).Value))

                    _pharmstoreObj.INDitnslno = "1"
                    _pharmstoreObj.INDmhcode = Trim(Session("HoCode"))


                    ' The OR… fields are filled only in direct-PO mode. Otherwise they keep their
                    ' default values on the object.
                    If _directPO Then

                        _pharmstoreObj.ORdate = _DateTimeNow
                        _pharmstoreObj.ORitem = Trim(CType(rptOrderItems.Items(_RowCount).FindControl("hidItemCode"), HtmlInputHidden).Value)
                        _pharmstoreObj.ORrate = Val(Trim(CType(rptOrderItems.Items(_RowCount).FindControl("txtPurRate"), HtmlInputText).Value))
                        ' These stock and level values are copied from hidden fields as trimmed
                        ' text, not through Val, so they arrive in whatever text form the rows
                        ' hold.
                        _pharmstoreObj.ORqoh = Trim(CType(rptOrderItems.Items(_RowCount).FindControl("hidSQOH"), HtmlInputHidden).Value)
                        _pharmstoreObj.ORphqoh = Trim(CType(rptOrderItems.Items(_RowCount).FindControl("hidOQOH"), HtmlInputHidden).Value)
                        _pharmstoreObj.ORminimum = Trim(CType(rptOrderItems.Items(_RowCount).FindControl("hidRminLvl"), HtmlInputHidden).Value)
                        _pharmstoreObj.ORmedium = Trim(CType(rptOrderItems.Items(_RowCount).FindControl("hidRmedLvl"), HtmlInputHidden).Value)
                        _pharmstoreObj.ORmaximum = Trim(CType(rptOrderItems.Items(_RowCount).FindControl("hidRmaxLvl"), HtmlInputHidden).Value)
                        _pharmstoreObj.ORreorder = Trim(CType(rptOrderItems.Items(_RowCount).FindControl("hidORNreOrder"), HtmlInputHidden).Value)
                        _pharmstoreObj.ORmanual = Val(Trim(CType(rptOrderItems.Items(_RowCount).FindControl("txtOrderQty"), HtmlInputText).Value))
                        _pharmstoreObj.ORfree = Val(Trim(CType(rptOrderItems.Items(_RowCount).FindControl("txtFreeQty"), HtmlInputText).Value))
                        _pharmstoreObj.ORsupplier = Trim(CType(rptOrderItems.Items(_RowCount).FindControl("hidSupplierCode"), HtmlInputHidden).Value)
                        _pharmstoreObj.ORstore = Trim(Session("StoreCounter"))
                        _pharmstoreObj.ORinno = ""
                        _pharmstoreObj.ORfinyear = Trim(_finanacialyear)
                        _pharmstoreObj.ORincslno = ""
                        _pharmstoreObj.ORmhcode = Trim(Session("HoCode"))
                    End If
                    _lstPOPdata.Add(_pharmstoreObj)
                End If
            Next
            ' An empty list is raised as an exception so the Catch logs it and shows the generic
            ' failure message.
            If _lstPOPdata.Count > 0 Then
                Dim _poNumber As String = ""
                ' _poNumber is passed for the BLL call to fill with the saved document number.
                Dim _result As Boolean = New Cylaza.Mediware.CAS.Domain.PharmacyStoreBLL().SavePOprep(_lstPOPdata, _directPO, _poNumber)
                If _result Then
                    ' Enabling print and new and disabling save stops the same list from being
                    ' posted twice from this view.
                    hdnSavedInNo.Value = _poNumber
                    btnPrint.Disabled = False
                    btnNew.Disabled = False
                    cmdSave.Disabled = True
                    _genfun.RunScript(Me, "ShowError('Info','Data saved successfully');", False)
                Else
                    Throw New Exception("Save failed after request sent to BLL")
                End If
            Else
                Throw New Exception("No valid quantity againt item found")
            End If
        Catch ex As Exception
            _genfun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            cmdSave.Disabled = False
            _genfun.RunScript(Me, "ShowError('Warning','Save failed');", False)
        End Try
    End Sub
    ''' <summary>
    ''' Disables Save before validating and re-enables it when validation fails or an exception
    ''' escapes. SavePOprep handles its own failures, so this Catch mainly sees errors from
    ''' ValidateEntries, such as a row missing an expected control.
    ''' </summary>
    Protected Sub cmdSave_ServerClick(sender As Object, e As EventArgs) Handles cmdSave.ServerClick
        Try
            cmdSave.Disabled = True
            If Not ValidateEntries() Then
                cmdSave.Disabled = False
                Exit Sub
            End If
            SavePOprep()
        Catch ex As Exception
            cmdSave.Disabled = False
            _genfun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            _genfun.RunScript(Me, "ShowError('Warning','Save failed');", False)
        End Try
    End Sub
    ''' <summary>
    ''' Validation runs only in filter mode (checkbox unticked). At least one code must be chosen,
    ''' and each visible text must equal the description stored when it was picked from the list.
    ''' Unused filters pass because both their values are empty.
    ''' </summary>
    Protected Sub btnProcess_ServerClick(sender As Object, e As EventArgs) Handles btnProcess.ServerClick
        If Not chkReorderLevel.Checked Then
            If Len(Trim(hdnGenCombCode.Value)) <= 0 And Len(Trim(hdnMedCategoryCode.Value)) <= 0 And Len(Trim(hdnmedGroupCode.Value)) <= 0 Then
                _genfun.RunScript(Me, "ShowError('Warning','Please select atleast one Medicine category/Medicine Group/Generic Combination');", True)
                Exit Sub
            End If

            ' Checks run in the order category, group, generic. The first mismatch clears that
            ' filter's text, code and description and stops, so later mismatches show up on the
            ' next click.
            If txtMedCategory.Value <> hdnMedCategoryDesc.Value Then
                _genfun.RunScript(Me, "ShowError('Warning','Select a valid Medicine Category from the list');", True)
                txtMedCategory.Value = "" : hdnMedCategoryCode.Value = "" : hdnMedCategoryDesc.Value = ""
                txtMedCategory.Focus() : Exit Sub
            End If
            If txtmedGroup.Value <> hdnmedGroupDesc.Value Then
                _genfun.RunScript(Me, "ShowError('Warning','Select a valid Medicine Group from the list');", True)
                txtmedGroup.Value = "" : hdnmedGroupCode.Value = "" : hdnmedGroupDesc.Value = ""
                txtmedGroup.Focus() : Exit Sub
            End If
            If txtGenComb.Value <> hdnGenCombDesc.Value Then
                _genfun.RunScript(Me, "ShowError('Warning','Select a valid Generic Combination from the list');", True)
                txtGenComb.Value = "" : hdnGenCombCode.Value = "" : hdnGenCombDesc.Value = ""
                txtGenComb.Focus() : Exit Sub
            End If
        End If

        ' Refreshes the hidden fields from the current controls before rebuilding, so the new list
        ' reflects the latest selections.
        IntialsControls()
        InitializeOrderItemsRepeater()
    End Sub


    ''' <summary>
    ''' Returns an HTML table of an item's recent purchase orders for the session's store. The count
    ''' is passed through as text to the BLL. An empty result returns an empty string, and a failure
    ''' returns "Initializing Error".
    ''' </summary>
    <System.Web.Services.WebMethod()> _
    Public Shared Function getLastThreePurchaseOrder(ByVal itcode As String, ByVal numberOfPOToBeListed As String) As String

        Dim _PSBLL As New Cylaza.Mediware.CAS.Domain.PharmacyStoreBLL
        Dim _gen As New GenFunction
        Dim _dt As New DataTable
        Dim sb As New System.Text.StringBuilder()
        Dim storeCounter = HttpContext.Current.Session("StoreCounter")
        Try

            _dt = _PSBLL.GetLast_N_PurchaseOrderForItems(itcode, numberOfPOToBeListed, storeCounter)

            If _dt.Rows.Count > 0 Then
                sb.Append("<table style='width:100%;' cellpadding='0' cellspacing='0' class='CommonTable Datatab1le'>")
                sb.Append("<thead>")
                sb.Append("<th>Date</th><th>PONO.</th><th>Supplier</th><th>Ordered Qty</th><th>Issued Qty</th><th>Pending Qty</th><th>Ordered Free</th><th>Issued Free</th><th>Pending Free</th><th>Rate</th>")
                sb.Append("<tbody>")
                For Each _row As DataRow In _dt.Rows

                    sb.Append("<tr>")
                    ' Dates are shown as dd/MM/yyyy, and only the supplier name is HTML-encoded.
                    sb.Append("<td>" & _gen.GetDateString(_row("POD_DATE"), "dd/MM/yyyy") & "</td>")
                    sb.Append("<td>" & _row("PO_NO") & "</td>")
                    sb.Append("<td>" & HttpUtility.HtmlEncode(_row("SUC_NAME")) & "</td>")
                    sb.Append("<td>" & _row("PON_ACTQTY") & "</td>")
                    sb.Append("<td>" & _row("pdn_supqty") & "</td>")
                    sb.Append("<td>" & _row("PENDING_QTY") & "</td>")
                    sb.Append("<td>" & _row("PON_ACTFREE") & "</td>")
                    sb.Append("<td>" & _row("pdn_supfrqty") & "</td>")
                    sb.Append("<td>" & _row("PENDING_FREE") & "</td>")
                    ' Math.Round with its default rule rounds midpoints to even. Example: a
                    ' Decimal 1.125 becomes 1.12.
                    sb.Append("<td>" & Math.Round(_row("PDN_RATE"), 2) & "</td>")
                    sb.Append("</tr>")

                Next
                sb.Append("</tbody>")
                sb.Append("</thead>")


                sb.Append("</table>")
            End If

            Return sb.ToString

        Catch ex As Exception
            _gen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            Return "Initializing Error"
        End Try
    End Function

    ''' <summary>
    ''' Same pattern as the purchase-order popup, but it lists earlier order entries from
    ''' GePreviousOrderForItems, showing the manual and free quantities per entry.
    ''' </summary>
    <System.Web.Services.WebMethod()> _
    Public Shared Function getPreviousOrderQty(ByVal itcode As String, ByVal numberOfPOToBeListed As String) As String

        Dim _PSBLL As New Cylaza.Mediware.CAS.Domain.PharmacyStoreBLL
        Dim _gen As New GenFunction
        Dim _dt As New DataTable
        Dim sb As New System.Text.StringBuilder()
        Dim storeCounter = HttpContext.Current.Session("StoreCounter")
        Try

            _dt = _PSBLL.GePreviousOrderForItems(itcode, numberOfPOToBeListed, storeCounter)

            If _dt.Rows.Count > 0 Then
                sb.Append("<table style='width:100%;' cellpadding='0' cellspacing='0' class='CommonTable Datatab1le'>")
                sb.Append("<thead>")
                sb.Append("<th>Date</th><th>NO.</th><th>Supplier</th><th>Qty</th><th>Free Qty</th><th>Rate</th>")
                sb.Append("<tbody>")
                For Each _row As DataRow In _dt.Rows

                    sb.Append("<tr>")
                    sb.Append("<td>" & _gen.GetDateString(_row("or_date"), "dd/MM/yyyy") & "</td>")
                    sb.Append("<td>" & _row("in_no") & "</td>")
                    sb.Append("<td>" & HttpUtility.HtmlEncode(_row("SUC_NAME")) & "</td>")
                    sb.Append("<td>" & _row("orn_manual") & "</td>")
                    sb.Append("<td>" & _row("orn_free") & "</td>")
                    sb.Append("<td>" & Math.Round(_row("PDN_RATE"), 2) & "</td>")
                    sb.Append("</tr>")

                Next
                sb.Append("</tbody>")
                sb.Append("</thead>")


                sb.Append("</table>")
            End If

            Return sb.ToString

        Catch ex As Exception
            _gen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            Return "Initializing Error"
        End Try
    End Function

    ''' <summary>
    ''' Lists purchase-order details for an item through GePendingPoDetails. The _pendingPO argument
    ''' is passed through to the BLL unchanged.
    ''' </summary>
    <System.Web.Services.WebMethod()> _
    Public Shared Function getPoDetails(ByVal itcode As String, ByVal numberOfPOToBeListed As String, ByVal _pendingPO As String) As String

        Dim _PSBLL As New Cylaza.Mediware.CAS.Domain.PharmacyStoreBLL
        Dim _gen As New GenFunction
        Dim _dt As New DataTable
        Dim sb As New System.Text.StringBuilder()
        Dim storeCounter = HttpContext.Current.Session("StoreCounter")
        Try

            _dt = _PSBLL.GePendingPoDetails(itcode, numberOfPOToBeListed, storeCounter, _pendingPO)

            If _dt.Rows.Count > 0 Then
                sb.Append("<table style='width:100%;' cellpadding='0' cellspacing='0' class='CommonTable Datatab1le'>")
                sb.Append("<thead>")
                sb.Append("<th>Date</th><th>NO.</th><th>Supplier</th><th>Qty</th><th>Free Qty</th><th>Rate</th>")
                sb.Append("<tbody>")
                For Each _row As DataRow In _dt.Rows

                    sb.Append("<tr>")
                    sb.Append("<td>" & _gen.GetDateString(_row("POD_DATE"), "dd/MM/yyyy") & "</td>")
                    sb.Append("<td>" & _row("PO_NO") & "</td>")
                    sb.Append("<td>" & HttpUtility.HtmlEncode(_row("SUC_NAME")) & "</td>")
                    sb.Append("<td>" & _row("PON_ACTQTY") & "</td>")
                    sb.Append("<td>" & _row("PON_ACTFREE") & "</td>")
                    sb.Append("<td>" & Math.Round(_row("PDN_RATE"), 2) & "</td>")
                    sb.Append("</tr>")

                Next
                sb.Append("</tbody>")
                sb.Append("</thead>")


                sb.Append("</table>")
            End If

            Return sb.ToString

        Catch ex As Exception
            _gen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            Return "Initializing Error"
        End Try
    End Function

    ''' <summary>
    ''' Finds the item's generic code, then lists the other rows of the current session order list
    ''' that share that CMCODE, excluding the item itself. It relies on Session("OrderItems") from
    ''' the last list build; a missing list makes Select throw, which returns "Initializing Error".
    ''' </summary>
    <System.Web.Services.WebMethod()> _
    Public Shared Function getItemsInSameGenericInCurrentList(ByVal itcode As String, ByVal ItemName As String, ByVal ReorderLevelType As String) As String

        Dim _PSBLL As New Cylaza.Mediware.CAS.Domain.PharmacyStoreBLL
        Dim _gen As New GenFunction
        Dim _dt As New DataTable
        Dim _dtFullData As New DataTable
        Dim sb As New System.Text.StringBuilder()
        Dim storeCounter = HttpContext.Current.Session("StoreCounter")
        Dim _genericCode As String = ""
        Dim _genericDescription As String = ""
        Dim _count As Integer = 0
        Dim _dtSelected As DataTable
        Try

            _dt = _PSBLL.GetGenericInformationFromItem(itcode)

            If _dt.Rows.Count > 0 Then
                ' When several generic rows come back, the last one read wins, because each pass
                ' overwrites the code.
                For Each _row As DataRow In _dt.Rows
                    _genericCode = _row("CM_CODE")
                    _genericDescription = _row("CMC_DESC")
                Next
            End If
            Dim _selectedData As DataRow()

            _dtFullData = HttpContext.Current.Session("OrderItems")

            ' Filters the in-memory list, not the database, so only items present in the current
            ' preparation are shown.
            _selectedData = _dtFullData.Select("CMCODE='" & _genericCode & "' and ItemCode <>'" & itcode & "'")

            If _selectedData.Count > 0 Then

                ' _dtSelected stays Nothing when nothing matches, and that is what triggers the
                ' "no data found" row below.
                _dtSelected = _selectedData.CopyToDataTable()

            End If


            sb.Append("<div>")
            sb.Append("<table style='width:100%;'><tr><td>List of  items in the same generic as <b style='color: rgb(255, 255, 255);background-color: #FF6600;padding: 1px;text-shadow: 1px 1px 2px #2F2626;'>" & HttpUtility.HtmlEncode(ItemName) & "</b></td></tr></table>")
            sb.Append("<table style='width:100%;' class='RulledTable'>")
            sb.Append("<tr>")
            sb.Append("<th>Sl#</th><th>Category</th><th>Medicine</th><th>Outlet Qty</th><th>Store Qty</th><th  style='text-align:right;'>Reorder Qty</th><th  style='text-align:right;'>Requested Qty</th>")
            sb.Append("</tr>")
            If IsNothing(_dtSelected) <> True Then
                If _dtSelected.Rows.Count > 0 Then

                    For Each _row As DataRow In _dtSelected.Rows
                        _count = _count + 1
                        sb.Append("<tr>")
                        sb.Append("<td>" & _count & "</td>")
                        sb.Append("<td>" & _row("Category") & "</td>")
                        sb.Append("<td>" & _row("ItemName") & "</td>")
                        ' OQOH, SQOH and ReqQty are the two-decimal strings built during the list
                        ' build. ORNreOrder is the unformatted need.
                        sb.Append("<td style='text-align:right;'>" & _row("OQOH") & "</td>")
                        sb.Append("<td style='text-align:right;'>" & _row("SQOH") & "</td>")
                        sb.Append("<td style='text-align:right;'>" & _row("ORNreOrder") & "</td>")
                        sb.Append("<td style='text-align:right;'>" & _row("ReqQty") & "</td>")
                        sb.Append("</tr>")

                    Next
                End If
            Else
                sb.Append("<tr>")
                sb.Append("<td colspan='7' style='text-align:center;'><span>no data found in the current list</span></td>")
                sb.Append("</tr>")
            End If
            sb.Append("</table>")
            sb.Append("</div>")

            Return sb.ToString

        Catch ex As Exception
            _gen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            Return "Initializing Error"
        End Try
    End Function
#End Region


    ''' <summary>
    ''' Starts a new preparation after a save by clearing the saved number, re-enabling Save and
    ''' disabling Print. The list is rebuilt from the hidden fields as left by the last Process or
    ''' first load, because IntialsControls is not called here.
    ''' </summary>
    Protected Sub btnNew_ServerClick(sender As Object, e As EventArgs) Handles btnNew.ServerClick

        hdnSavedInNo.Value = ""
        cmdSave.Disabled = False
        btnPrint.Disabled = True
        InitializeOrderItemsRepeater()

    End Sub
End Class
