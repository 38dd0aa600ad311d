' SQL Server stand-in for PriceUpdate: the suite's stored procedures (SP_PriceUpdate, MarginUpdate,
' InsertMarginResetItem, InsertMarginReset, MarginRecalculateItem, MarginRecalculate), written
' in VB over parameterized SQLite statements. A procedure exists in a database only while
' sys_procedures has a row for it.
Imports System.Globalization

Public Module Procedures
    Private ReadOnly Known As String() = {"SP_PriceUpdate", "MarginUpdate", "InsertMarginResetItem", "InsertMarginReset", "MarginRecalculateItem", "MarginRecalculate"}

    ' Columns of Rows(): 0 rowid, 1 item code, 2 name, 3 cost, 4 base margin, 5 colourant margin,
    ' 6 tax %, 7 selling price, 8 MRP, 9 company, 10 product, 11 base, 12 margin column.
    Private Const RowSelect As String =
        "SELECT {t}.rowid, {code}, {name}, ifnull({x}cost,0), ifnull({x}base_margin,0), ifnull({x}color_margin,0), ifnull(tx.mtm_tngst_rate,0), " &
        "ifnull({x}mrp,0), ifnull({x}max_rate,0), c6.mcd_cat_name, c2.mcd_cat_name, c4.mcd_cat_name, c3.mcd_cat_name FROM {from} " &
        "LEFT JOIN med_tax_mast tx ON tx.mtm_tax_code = h.mih_saletax_code " &
        "LEFT JOIN med_category_dtl c6 ON c6.mcd_cat_code = h.mih_category_6 AND c6.mcd_cat_aname = 'MIH_CATEGORY_6' " &
        "LEFT JOIN med_category_dtl c2 ON c2.mcd_cat_code = h.mih_category_2 AND c2.mcd_cat_aname = 'MIH_CATEGORY_2' " &
        "LEFT JOIN med_category_dtl c4 ON c4.mcd_cat_code = h.mih_category_4 AND c4.mcd_cat_aname = 'MIH_CATEGORY_4' " &
        "LEFT JOIN med_category_dtl c3 ON c3.mcd_cat_code = h.mih_category_3 AND c3.mcd_cat_aname = 'MIH_CATEGORY_3' "
    Private Const Above As String = " AND ifnull({x}mrp,0) > ifnull({x}max_rate,0)"

    Public Function IsKnown(name As String) As Boolean
        Return Known.Any(Function(k) String.Equals(k, name, StringComparison.OrdinalIgnoreCase))
    End Function

    Public Sub [Call](e As SqlEngine, name As String, args As List(Of Object))
        If e.Query("SELECT 1 FROM sys_procedures WHERE name = @p0 COLLATE NOCASE", name).Count = 0 OrElse Not IsKnown(name) Then
            Throw New SqlError(2812, "Could not find stored procedure '" & name & "'.")
        End If
        e.Run("SAVEPOINT proc")
        Try
            Select Case name.ToLowerInvariant()
                Case "sp_priceupdate" : PriceUpdate(e)
                Case "marginupdate" : MarginUpdate(e, S(args, 0), S(args, 1), S(args, 2), S(args, 3), D(args, 4), D(args, 5))
                Case "insertmarginresetitem" : InsertReset(e, False)
                Case "insertmarginreset" : InsertReset(e, True)
                Case "marginrecalculateitem" : Recalculate(e, False, D(args, 0), Nothing, "WHERE h.mih_item_code >= 2")
                Case "marginrecalculate"
                    Recalculate(e, True, D(args, 0), D(args, 1), "WHERE c2.mcd_cat_name = @p0 COLLATE NOCASE AND c4.mcd_cat_name = @p1 COLLATE NOCASE AND c3.mcd_cat_name = @p2 COLLATE NOCASE", S(args, 2), S(args, 3), S(args, 4))
            End Select
            e.Run("RELEASE proc")
        Catch ex As Exception
            Try
                e.Run("ROLLBACK TO proc") : e.Run("RELEASE proc")
            Catch
            End Try
            Dim er As SqlError = SqlError.FromException(ex)
            er.Proc = name
            Throw er
        End Try
    End Sub

    Private Function S(args As List(Of Object), i As Integer) As String
        If args Is Nothing OrElse i >= args.Count OrElse args(i) Is Nothing Then Return ""
        Return Convert.ToString(args(i), CultureInfo.InvariantCulture)
    End Function

    Private Function D(args As List(Of Object), i As Integer) As Decimal
        Dim v As String = S(args, i).Trim()
        ' An empty or blank argument becomes 0 here, while SQL Server raises error 8114 when it
        ' converts an empty varchar to numeric.
        If v = "" Then Return 0
        Dim r As Decimal
        ' NumberStyles.Float also accepts exponent forms such as "1E2" and gives 100 for it, while
        ' SQL Server's conversion from varchar to numeric rejects exponent notation with error
        ' 8114.
        If Decimal.TryParse(v, NumberStyles.Float, CultureInfo.InvariantCulture, r) Then Return r
        Throw New SqlError(8114, "Error converting data type varchar to numeric.")
    End Function

    ''' <summary>Item rows (shade = False) or shade card rows with their parent item's tax and categories.</summary>
    Private Function Rows(e As SqlEngine, shade As Boolean, where As String, ParamArray p As Object()) As List(Of Object())
        Dim sql As String = RowSelect & where
        If shade Then
            sql = sql.Replace("{t}", "s").Replace("{code}", "s.msc_parent_item_code").Replace("{name}", "s.msc_search_item_name").Replace("{x}", "s.msc_") _
                     .Replace("{from}", "med_shade_card s LEFT JOIN med_item_hdr h ON h.mih_item_code = s.msc_parent_item_code")
        Else
            sql = sql.Replace("{t}", "h").Replace("{code}", "h.mih_item_code").Replace("{name}", "h.mih_item_name").Replace("{x}", "h.mih_").Replace("{from}", "med_item_hdr h")
        End If
        Return e.Query(sql, p)
    End Function

    Private Function Price(row As Object(), bm As Decimal, cm As Decimal) As Decimal
        Return Math.Round(CDec(row(3)) * (1D + (bm + cm) / 100D) * (1D + CDec(row(6)) / 100D), 2, MidpointRounding.AwayFromZero)
    End Function

    ''' <summary>Sets a row's margins and its selling price from them.</summary>
    Private Function SetRow(e As SqlEngine, shade As Boolean, row As Object(), bm As Decimal, cm As Decimal) As Decimal
        Dim sp As Decimal = Price(row, bm, cm)
        If shade Then
            e.Run("UPDATE med_shade_card SET msc_base_margin = @p0, msc_color_margin = @p1, msc_mrp = @p2 WHERE rowid = @p3", bm, cm, sp, row(0))
        Else
            e.Run("UPDATE med_item_hdr SET mih_base_margin = @p0, mih_color_margin = @p1, mih_mrp = @p2 WHERE rowid = @p3", bm, cm, sp, row(0))
        End If
        Return sp
    End Function

    ''' <summary>SP_PriceUpdate @mode: reprices items and shade cards, then rebuilds VwBasedata.</summary>
    Private Sub PriceUpdate(e As SqlEngine)
        For Each shade In {False, True}
            For Each r In Rows(e, shade, "")
                SetRow(e, shade, r, CDec(r(4)), CDec(r(5)))
            Next
        Next
        Dim cols As New List(Of String)
        For Each r In e.Query("SELECT mcd_cat_name FROM med_category_dtl WHERE mcd_cat_aname = 'MIH_CATEGORY_3' AND mcd_cat_name IS NOT NULL ORDER BY mcd_cat_code")
            If Not cols.Contains(CStr(r(0)), StringComparer.OrdinalIgnoreCase) Then cols.Add(CStr(r(0)))
        Next
        e.Run("DROP TABLE IF EXISTS VwBasedata")
        e.Run("CREATE TABLE VwBasedata (COMPANY NVARCHAR(100) COLLATE NOCASE, PRODUCT NVARCHAR(100) COLLATE NOCASE, BASE NVARCHAR(100) COLLATE NOCASE" &
              String.Concat(cols.Select(Function(c) ", """ & c.Replace("""", """""") & """ DECIMAL(18,4)")) & ")")
        Dim grid As New Dictionary(Of String, Object())(StringComparer.OrdinalIgnoreCase)
        For Each r In Rows(e, False, "WHERE h.mih_item_code >= 2 AND c6.mcd_cat_name IS NOT NULL AND c2.mcd_cat_name IS NOT NULL AND c4.mcd_cat_name IS NOT NULL ORDER BY h.mih_item_code")
            Dim key As String = r(9) & vbTab & r(10) & vbTab & r(11)
            If Not grid.ContainsKey(key) Then
                Dim values(cols.Count + 2) As Object
                values(0) = r(9) : values(1) = r(10) : values(2) = r(11)
                grid(key) = values
            End If
            Dim k As Integer = If(TypeOf r(12) Is String, cols.FindIndex(Function(c) String.Equals(c, CStr(r(12)), StringComparison.OrdinalIgnoreCase)), -1)
            If k >= 0 AndAlso grid(key)(k + 3) Is Nothing Then grid(key)(k + 3) = r(4)
        Next
        Dim insert As String = "INSERT INTO VwBasedata VALUES (" & String.Join(",", Enumerable.Range(0, cols.Count + 3).Select(Function(i) "@p" & i)) & ")"
        For Each values In grid.Values
            e.Run(insert, values)
        Next
    End Sub

    ''' <summary>MarginUpdate: kind 0 sets the base margin, kind 1 the colourant margin ('' company = any but item code 1).</summary>
    Private Sub MarginUpdate(e As SqlEngine, company As String, product As String, base As String, marginCol As String, margin As Decimal, kind As Decimal)
        Dim where As String = "WHERE c2.mcd_cat_name = @p0 COLLATE NOCASE AND c4.mcd_cat_name = @p1 COLLATE NOCASE AND c3.mcd_cat_name = @p2 COLLATE NOCASE"
        where &= If(kind = 0 OrElse company <> "", " AND c6.mcd_cat_name = @p3 COLLATE NOCASE", " AND h.mih_item_code >= 2")
        For Each shade In {False, True}
            For Each r In Rows(e, shade, where, product, base, marginCol, company)
                If kind = 0 Then SetRow(e, shade, r, margin, CDec(r(5))) Else SetRow(e, shade, r, CDec(r(4)), margin)
            Next
        Next
    End Sub

    ''' <summary>InsertMarginResetItem (items, after clearing the table) / InsertMarginReset (shade cards, code 1).</summary>
    Private Sub InsertReset(e As SqlEngine, shade As Boolean)
        If Not shade Then e.Run("DELETE FROM med_margin_reset")
        Dim where As String = If(shade, "WHERE 1 = 1", "WHERE h.mih_item_code >= 2") & Above.Replace("{x}", If(shade, "s.msc_", "h.mih_"))
        For Each r In Rows(e, shade, where)
            e.Run("INSERT INTO med_margin_reset (mmr_item_code, mmr_item_name, mmr_sp, mmr_max_rate, mmr_prev_base_margin, mmr_base_margin, " &
                  "mmr_prevcolor_margin, mmr_color_margin, mmr_col6, mmr_col2, mmr_col4) VALUES (@p0, @p1, @p2, @p3, @p4, @p4, @p5, @p5, @p6, @p7, @p8)",
                  If(shade, 1, r(1)), r(2), r(7), r(8), r(4), r(5), r(9), r(10), r(11))
        Next
    End Sub

    ''' <summary>MarginRecalculateItem / MarginRecalculate: margins that bring prices above MRP down to it.</summary>
    Private Sub Recalculate(e As SqlEngine, shade As Boolean, mode As Decimal, tax As Object, where As String, ParamArray p As Object())
        where &= Above.Replace("{x}", If(shade, "s.msc_", "h.mih_"))
        For Each r In Rows(e, shade, where, p)
            If tax IsNot Nothing AndAlso CDec(r(6)) <> CDec(tax) Then Continue For
            Dim cost As Decimal = CDec(r(3)) * (1D + CDec(r(6)) / 100D)
            If cost <= 0 Then Continue For
            Dim total As Decimal = (CDec(r(8)) / cost - 1D) * 100D
            Dim bm As Decimal = CDec(r(4)), cm As Decimal = CDec(r(5))
            Dim m As Decimal = Math.Round(total - If(mode = 0, cm, bm), 4, MidpointRounding.AwayFromZero)
            For tries As Integer = 0 To 3
                If Price(r, If(mode = 0, m, bm), If(mode = 0, cm, m)) <= CDec(r(8)) Then Exit For
                m -= 0.0001D
            Next
            If mode = 0 Then SetRow(e, shade, r, m, cm) Else SetRow(e, shade, r, bm, m)
            Dim col As String = If(mode = 0, "mmr_base_margin", "mmr_color_margin")
            If shade Then
                e.Run("UPDATE med_margin_reset SET " & col & " = @p0 WHERE mmr_item_code = 1 AND mmr_item_name = @p1", m, r(2))
            Else
                e.Run("UPDATE med_margin_reset SET " & col & " = @p0 WHERE mmr_item_code = @p1", m, r(1))
            End If
        Next
    End Sub
End Module
