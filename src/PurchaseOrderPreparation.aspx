<%@ Page Language="C#" AutoEventWireup="false" Inherits="PharmacyStore_PurchaseOrderPreparation" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Purchase Order Preparation</title>
    <style>
        .Warning { color: #c00; } .Info { color: #070; } .Mandatory { border: 1px solid #c00; }
        #lookupList, #histBox { display: none; position: absolute; background: #fff; border: 1px solid #888; padding: 4px; z-index: 9; }
        #histBox { position: fixed; top: 60px; left: 20px; right: 20px; }
        #lookupList ul { margin: 0; padding: 0; list-style: none; }
    </style>
    <script>
        function $g(id) { return document.getElementById(id); }
        function ShowError(kind, text) { var m = $g('msg'); m.className = kind; m.textContent = text; }
        function lookup(box, type) {
            PageMethods.LoadAjax({ Type: type, sFilter: box.value, CtrlId: box.id }, function (html) {
                var l = $g('lookupList'), r = box.getBoundingClientRect();
                l.innerHTML = html; l.style.left = (r.left + window.scrollX) + 'px'; l.style.top = (r.bottom + window.scrollY) + 'px'; l.style.display = 'block';
            });
        }
        function pick(id, desc, hidDesc, hidCode, code) {
            $g(id).value = desc; if (hidDesc) $g(hidDesc).value = desc; $g(hidCode).value = code; $g('lookupList').style.display = 'none';
        }
        function InsertMedCategory(desc, code, id) { pick(id, desc, 'hdnMedCategoryDesc', 'hdnMedCategoryCode', code); }
        function InsertMedGroup(desc, code, id) { pick(id, desc, 'hdnmedGroupDesc', 'hdnmedGroupCode', code); }
        function InsertGenComb(desc, code, id) { pick(id, desc, 'hdnGenCombDesc', 'hdnGenCombCode', code); }
        function InsertSupplier(desc, code, id) { pick(id, desc, null, id.replace('txtSupplierName', 'hidSupplierCode'), code); }
        function showBox(html) { $g('histBody').innerHTML = html || 'No data found'; $g('histBox').style.display = 'block'; return false; }
        function sameGeneric(link, code) {
            PageMethods.getItemsInSameGenericInCurrentList(code, link.parentNode.parentNode.querySelector('.ItemName').textContent, $g('hidchkStatusReorder').value, showBox);
            return false;
        }
        function printList() { var w = window.open(''); w.document.write($g('DivPrintDetails').innerHTML); w.document.close(); w.print(); }
        function closePage() { if (window.parent !== window && window.parent.$) window.parent.$('#CallingPageDiv').dialog('close'); else window.close(); }
    </script>
</head>
<body>
<form id="form1" runat="server">
    <asp:ScriptManager ID="ScriptManager1" runat="server" EnablePageMethods="true" />
    <div id="msg"></div>
    <asp:UpdateProgress ID="updateProgress1" runat="server" AssociatedUpdatePanelID="UpdatePanel1"><ProgressTemplate>Please wait...</ProgressTemplate></asp:UpdateProgress>
    <asp:UpdatePanel ID="UpdatePanel1" runat="server"><ContentTemplate>
        Order type <select id="cmbReordertype" runat="server"><option value="min">Minimum</option><option value="med">Medium</option><option value="max">Maximum</option></select>
        Calculation <select id="cmbPorderCalc" runat="server"><option value="S">Store stock</option><option value="SO">Store and outlet stock</option></select>
        <label><input type="checkbox" id="chkReorderLevel" runat="server" /> Below reorder level</label>
        Category <input type="text" id="txtMedCategory" runat="server" autocomplete="off" onkeyup="lookup(this, 'MedCategory')" />
        Group <input type="text" id="txtmedGroup" runat="server" autocomplete="off" onkeyup="lookup(this, 'MedGroup')" />
        Generic <input type="text" id="txtGenComb" runat="server" autocomplete="off" onkeyup="lookup(this, 'GenComB')" />
        <input type="button" id="btnProcess" runat="server" value="Process" />
        Purchase days <span id="SpnPurchaseDays" runat="server"></span>
        <input type="hidden" id="hdnMedCategoryDesc" runat="server" /><input type="hidden" id="hdnMedCategoryCode" runat="server" />
        <input type="hidden" id="hdnmedGroupDesc" runat="server" /><input type="hidden" id="hdnmedGroupCode" runat="server" />
        <input type="hidden" id="hdnGenCombDesc" runat="server" /><input type="hidden" id="hdnGenCombCode" runat="server" />
        <input type="hidden" id="hdnSavedInNo" runat="server" /><input type="hidden" id="hdnslno" runat="server" />
        <input type="hidden" id="hidOrderType" runat="server" /><input type="hidden" id="hidOutlet" runat="server" />
        <input type="hidden" id="hidOrderCalc" runat="server" /><input type="hidden" id="hidSelectedDate" runat="server" />
        <input type="hidden" id="hidchkStatusReorder" runat="server" /><input type="hidden" id="hidchkStatusDirectPO" runat="server" />
        <div id="DivPrintDetails" runat="server">
            <table>
                <tr><th>Sl#</th><th>Category</th><th>Item</th><th>Alias</th><th>Outlet Qty</th><th>Store Qty</th><th>Level</th><th>Req Qty</th>
                    <th>Order Qty</th><th>Free Qty</th><th>Rate</th><th>Supplier</th><th>Ordered today</th><th>PO pending</th><th>History</th></tr>
                <asp:Repeater ID="rptOrderItems" runat="server"><ItemTemplate>
                <tr><td><%# Eval("Slno") %></td><td><%# Eval("Category") %></td><td class="ItemName"><%# Eval("ItemName") %></td><td><%# Eval("ItemAlias") %></td>
                    <td><%# Eval("OQOH") %></td><td><%# Eval("SQOH") %></td><td><%# Eval("Lvl") %></td><td><%# Eval("ReqQty") %></td>
                    <td><input type="text" id="txtOrderQty" runat="server" value='<%# Eval("OrderQty") %>' /></td>
                    <td><input type="text" id="txtFreeQty" runat="server" value='<%# Eval("FreeQty") %>' /></td>
                    <td><input type="text" id="txtPurRate" runat="server" value='<%# Eval("PurRate") %>' /></td>
                    <td><input type="text" id="txtSupplierName" runat="server" autocomplete="off" onkeyup="lookup(this, 'Supplier')" value='<%# Eval("SupplierName") %>' />
                        <input type="hidden" id="hidSupplierCode" runat="server" value='<%# Eval("SupplierCode") %>' />
                        <input type="hidden" id="hidItemCode" runat="server" value='<%# Eval("ItemCode") %>' />
                        <input type="hidden" id="hidSQOH" runat="server" value='<%# Eval("SQOH") %>' />
                        <input type="hidden" id="hidOQOH" runat="server" value='<%# Eval("OQOH") %>' />
                        <input type="hidden" id="hidRminLvl" runat="server" value='<%# Eval("RminLvl") %>' />
                        <input type="hidden" id="hidRmedLvl" runat="server" value='<%# Eval("RmedLvl") %>' />
                        <input type="hidden" id="hidRmaxLvl" runat="server" value='<%# Eval("RmaxLvl") %>' />
                        <input type="hidden" id="hidORNreOrder" runat="server" value='<%# Eval("ORNreOrder") %>' /></td>
                    <td><%# Eval("Pending") %></td><td><%# Eval("PendingPo") %></td>
                    <td><a href="#" onclick="PageMethods.getLastThreePurchaseOrder('<%# Eval("ItemCode") %>', '3', showBox); return false;">Last POs</a>
                        <a href="#" onclick="PageMethods.getPreviousOrderQty('<%# Eval("ItemCode") %>', '3', showBox); return false;">Orders</a>
                        <a href="#" onclick="PageMethods.getPoDetails('<%# Eval("ItemCode") %>', '3', '<%# Eval("PendingPo") %>', showBox); return false;">Pending POs</a>
                        <a href="#" onclick="return sameGeneric(this, '<%# Eval("ItemCode") %>');">Same generic</a></td></tr>
                </ItemTemplate></asp:Repeater>
            </table>
        </div>
        <input type="button" id="cmdSave" runat="server" value="Save" />
        <input type="button" id="btnPrint" runat="server" value="Print" disabled="disabled" onclick="printList()" />
        <input type="button" id="btnNew" runat="server" value="New" />
        <input type="button" id="cmdClose" runat="server" value="Close" onclick="closePage()" />
    </ContentTemplate></asp:UpdatePanel>
    <div id="lookupList"></div>
    <div id="histBox"><a href="#" onclick="this.parentNode.style.display = 'none'; return false;">Close</a><div id="histBody"></div></div>
</form>
</body>
</html>
