Namespace Cylaza.Mediware.CAS.Domain
    ''' <summary>
    ''' Every method except SavePOprep runs one query through Db.GetTable and returns the rows as a
    ''' DataTable, and SavePOprep writes its rows in one transaction on a connection of its own.
    ''' </summary>
    Public Class PharmacyStoreBLL

        ' The item's purchase orders of the store with what goods received brought in so far, the newest first.
        Private Const PurchaseOrdersSql As String = "SELECT p.pod_date, p.po_no, s.suc_name, p.pon_actqty, coalesce(sum(g.pdn_qty), 0) AS pdn_supqty, " &
            "p.pon_actqty - coalesce(sum(g.pdn_qty), 0) AS pending_qty, p.pon_actfree, coalesce(sum(g.pdn_free), 0) AS pdn_supfrqty, " &
            "p.pon_actfree - coalesce(sum(g.pdn_free), 0) AS pending_free, p.pdn_rate " &
            "FROM ph_po p JOIN ph_supplier s ON s.su_code = p.su_code LEFT JOIN ph_grn g ON g.po_no = p.po_no AND g.it_code = p.it_code " &
            "WHERE p.it_code = @p0 AND p.st_code = @p1 GROUP BY p.po_no, p.it_code, s.su_code " &
            "HAVING NOT @p3 OR p.pon_actqty > coalesce(sum(g.pdn_qty), 0) ORDER BY p.pod_date DESC LIMIT @p2"

        ''' <summary>
        ''' Returns the store's purchase-days setting for that store and head-office code, or an
        ''' empty table when no parameter row matches.
        ''' </summary>
        Public Function GetPurchaseOrderParameters(ByVal storeCounter As String, ByVal hoCode As String) As DataTable
            Return Db.GetTable("SELECT psn_purissdays FROM ph_storeparameter WHERE ps_store = @p0 AND ps_mhcode = @p1", storeCounter, hoCode)
        End Function

        Public Function GetOrderPrepData(ByVal storeCounter As String, ByVal reorderStatus As String, ByVal medCategoryCode As String,
                                         ByVal medGroupCode As String, ByVal genCombCode As String, ByVal reorderType As String) As DataTable
            ' With reorderStatus "Y", the category, group and generic filters are ignored. Only
            ' items whose stock is below the level chosen by reorderType are listed: "MIN" for
            ' minimum, "MAX" for maximum, any other value for medium. For example, stock 3 against
            ' minimum 5 is listed and stock 8 is not. Otherwise each empty filter code matches
            ' every item. pendingpocount counts the item's orders in the store whose ordered
            ' quantity still exceeds what was received.
            Return Db.GetTable("SELECT i.it_code, i.itc_desc, i.itc_alias, i.cm_code, c.mcc_alias, s.itn_qoh, s.pha_stock, " &
                "s.itn_reminlvl, s.itn_remedlvl, s.itn_remaxlvl, (SELECT count(*) FROM ph_po p WHERE p.it_code = s.it_code AND p.st_code = s.st_code " &
                "AND p.pon_actqty > (SELECT coalesce(sum(g.pdn_qty), 0) FROM ph_grn g WHERE g.po_no = p.po_no AND g.it_code = p.it_code)) AS pendingpocount " &
                "FROM ph_itemstore s JOIN ph_item i ON i.it_code = s.it_code LEFT JOIN ph_medcategory c ON c.mc_code = i.mc_code " &
                "WHERE s.st_code = @p0 AND CASE WHEN @p1 = 'Y' THEN s.itn_qoh < CASE @p5 WHEN 'MIN' THEN s.itn_reminlvl WHEN 'MAX' THEN s.itn_remaxlvl ELSE s.itn_remedlvl END " &
                "ELSE (@p2 = '' OR i.mc_code = @p2) AND (@p3 = '' OR i.mg_code = @p3) AND (@p4 = '' OR i.cm_code = @p4) END ORDER BY i.itc_desc",
                storeCounter, reorderStatus, medCategoryCode, medGroupCode, genCombCode, reorderType)
        End Function

        Public Function GetDateWiseOrderData(ByVal orderDate As DateTime, ByVal storeCounter As String) As DataTable
            ' Casting both sides to date compares only the day, so an order at any time that day
            ' matches, and an empty storeCounter lists the orders of all stores.
            Return Db.GetTable("SELECT or_item AS it_code, orn_manual FROM ph_order WHERE or_date::date = @p0::date AND (@p1 = '' OR or_store = @p1) ORDER BY or_date DESC", orderDate, storeCounter)
        End Function

        Public Function GetLastPurchaseDetails() As DataTable
            ' There is no filter, so rows for every item come back with the newest receipt first,
            ' and the first row met for an item is its latest purchase.
            Return Db.GetTable("SELECT g.it_code, g.pdn_rate, g.pdn_free, p.su_code, s.suc_name FROM ph_grn g " &
                "JOIN ph_po p ON p.po_no = g.po_no AND p.it_code = g.it_code JOIN ph_supplier s ON s.su_code = p.su_code ORDER BY g.pdn_date DESC")
        End Function

        Public Function GetSupplierDetails(ByVal filter As String) As DataTable
            ' strpos on lower-cased text gives a case-insensitive substring match, and the filter
            ' is a bound parameter, so a quote in it matches literally.
            Return Db.GetTable("SELECT su_code, suc_name FROM ph_supplier WHERE strpos(lower(suc_name), lower(@p0)) > 0 ORDER BY suc_name", filter)
        End Function

        Public Function GetMedicineGroups(ByVal filter As String) As DataTable
            ' A group matches when the filter appears in either its description or its alias.
            Return Db.GetTable("SELECT mg_code, mgc_desc, mgc_alias FROM ph_medgroup WHERE strpos(lower(mgc_desc), lower(@p0)) > 0 OR strpos(lower(mgc_alias), lower(@p0)) > 0 ORDER BY mgc_desc", filter)
        End Function

        Public Function GetMedicineCategory(ByVal filter As String) As DataTable
            Return Db.GetTable("SELECT mc_code, mcc_desc, mcc_alias FROM ph_medcategory WHERE strpos(lower(mcc_desc), lower(@p0)) > 0 OR strpos(lower(mcc_alias), lower(@p0)) > 0 ORDER BY mcc_desc", filter)
        End Function

        Public Function GetGeneric(ByVal filter As String) As DataTable
            ' A generic matches when the filter appears in either its description or its alias.
            Return Db.GetTable("SELECT cm_code, cmc_desc, cmc_alias FROM ph_generic WHERE strpos(lower(cmc_desc), lower(@p0)) > 0 OR strpos(lower(cmc_alias), lower(@p0)) > 0 ORDER BY cmc_desc", filter)
        End Function

        Public Function GetGenericInformationFromItem(ByVal itcode As String) As DataTable
            ' This is an inner join, so an item whose generic code has no ph_generic row returns
            ' no rows.
            Return Db.GetTable("SELECT i.cm_code, g.cmc_desc FROM ph_item i JOIN ph_generic g ON g.cm_code = i.cm_code WHERE i.it_code = @p0", itcode)
        End Function

        Public Function GetLast_N_PurchaseOrderForItems(ByVal itcode As String, ByVal count As String, ByVal storeCounter As String) As DataTable
            ' Binds item as @p0, store as @p1 and limit as @p2. CInt throws on non-numeric text.
            ' False in @p3 makes HAVING pass every order, so fully received ones stay. For
            ' example, 10 ordered with 2 free, against 6 received with 1 free, shows pending 4 and
            ' 1.
            Return Db.GetTable(PurchaseOrdersSql, itcode, storeCounter, CInt(count), False)
        End Function

        Public Function GePendingPoDetails(ByVal itcode As String, ByVal count As String, ByVal storeCounter As String, ByVal pendingPO As String) As DataTable
            ' True in @p3 keeps only orders whose ordered quantity exceeds the total received, so
            ' 5 ordered and 5 received is dropped.
            Return Db.GetTable(PurchaseOrdersSql, itcode, storeCounter, CInt(count), True)
        End Function

        Public Function GePreviousOrderForItems(ByVal itcode As String, ByVal count As String, ByVal storeCounter As String) As DataTable
            ' The rate is aliased pdn_rate to match the purchase-order queries, and orders on the
            ' same date come back by indent number, highest first.
            Return Db.GetTable("SELECT o.or_date, o.in_no, s.suc_name, o.orn_manual, o.orn_free, o.or_rate AS pdn_rate FROM ph_order o " &
                "JOIN ph_supplier s ON s.su_code = o.or_supplier WHERE o.or_item = @p0 AND o.or_store = @p1 ORDER BY o.or_date DESC, o.in_no DESC LIMIT @p2",
                itcode, storeCounter, CInt(count))
        End Function

        ' Writes one indent for the list, a detail row an item and, for a direct purchase order, an order row an item.
        Public Function SavePOprep(ByVal items As List(Of POprepIndentPODto), ByVal directPO As Boolean, ByRef poNumber As String) As Boolean
            ' If any insert throws before Commit, disposing the uncommitted transaction rolls it
            ' back, so no indent, detail or order row is kept and the exception reaches the
            ' caller.
            Using _con = Db.Open(), _transaction = _con.BeginTransaction()
                ' An empty list throws here, before anything is inserted.
                Dim _head = items(0)
                ' RETURNING hands back the number the database assigns, and every detail and order
                ' row of this call is keyed by it.
                Dim _inNo = CInt(Db.Command(_con, "INSERT INTO ph_indent (inm_date, inm_oucode, inm_type, inm_remarks, inm_cancel, inm_user, inm_store, " &
                    "inm_mark, inm_finyear, inm_mhcode) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9) RETURNING inm_no",
                    {_head.INMdate, _head.INMoucode, _head.INMtype, _head.INMremarks, _head.INMcancel, _head.INMuser, _head.INMstore,
                     _head.INMmark, _head.INMfinyear, _head.INMmhcode}).ExecuteScalar())
                ' The serial number starts at 1 and is used for both ind_slno and or_incslno, so
                ' an item's detail row and order row share it.
                For _slno = 1 To items.Count
                    Dim _item = items(_slno - 1)
                    Db.Command(_con, "INSERT INTO ph_indentdet (ind_inno, ind_slno, ind_item, ind_qty, ind_store, ind_mark, ind_marklevel, ind_supplier, " &
                        "ind_rate, ind_ordqty, ind_itnslno, ind_mhcode) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11)",
                        {_inNo, _slno, _item.INDitem, _item.INDqty, _item.INDstore, _item.INDmark, _item.INDmarkLevel, _item.INDsupplier,
                         _item.INDrate, _item.INDordQty, _item.INDitnslno, _item.INDmhcode}).ExecuteNonQuery()
                    If directPO Then
                        Db.Command(_con, "INSERT INTO ph_order (in_no, or_incslno, or_date, or_item, or_rate, or_qoh, or_phqoh, or_minimum, or_medium, " &
                            "or_maximum, or_reorder, orn_manual, orn_free, or_supplier, or_store, or_finyear, or_mhcode) VALUES (@p0, @p1, @p2, @p3, @p4, " &
                            "@p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12, @p13, @p14, @p15, @p16)",
                            {_inNo, _slno, _item.ORdate, _item.ORitem, _item.ORrate, _item.ORqoh, _item.ORphqoh, _item.ORminimum, _item.ORmedium,
                             _item.ORmaximum, _item.ORreorder, _item.ORmanual, _item.ORfree, _item.ORsupplier, _item.ORstore, _item.ORfinyear,
                             _item.ORmhcode}).ExecuteNonQuery()
                    End If
                Next
                ' Commit runs only after every row is inserted, and poNumber is set only after
                ' that, so the caller never gets a number for an indent that was not saved.
                _transaction.Commit()
                poNumber = CStr(_inNo)
            End Using
            ' Failures surface as exceptions, so the only value returned is True.
            Return True
        End Function
    End Class
End Namespace
