' Builds a claim register report for a date range and a set of parties, then runs it through
' SK_ClaimRegister. The date range comes from the caller, from the company table's year bounds, or
' from Sk_CallDateDialog, and is kept in cdt1/cdt2, which are not declared in this method.
' Sk_LoadCusparty then fills SK_FrmCusparty, whose two grids supply the chosen parties and a
' settlement filter. From these the method builds a UNION query over claims tied to purchases and
' to transfers-in. Before running the report it pushes a description of the run onto
' DispStack/DispRecord and returns both in retval11, while every early exit closes the connection
' and returns nothing.
Partial Public Class PmsRenrevia4

    Public Function SK_ClaimRegister_Main(ByVal myForm As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        ' With errors resumed, a failing statement such as a bad grid cell conversion or a failed
        ' query is skipped silently and the method carries on with whatever values it already has.
        On Error Resume Next
        Dim s As New clsPmsErrorLog '12.01.2015
        Dim cn As New ADODB.Connection
        Dim cmdsql As String
        Dim frmdt As String
        Dim todt As String
        Dim cpyrs As ADODB.Recordset
        Dim tmpfrmdt As Date
        ' The connection stays open through the party selection form and is closed on every path
        ' out of the method below.
        cn.Open(constring)
        ' The grid, label and caption on myForm are cleared first, so a cancelled run leaves the
        ' form blank rather than showing the previous report.
        myForm.MSHFlexGrid1.Rows = 0
        myForm.MSHFlexGrid1.set_Cols(0)
        myForm.label3.text = ""
        myForm.text = "" '05.01.2008

        cdt1 = cddt1
        cdt2 = cddt2

        ' When the universal report date is not in use, unset dates fall back to the company's
        ' year bounds and the date dialog is always shown.
        If UseReportDateUniv = False Then

            cpyrs = New ADODB.Recordset
            cmdsql = "SELECT yearfrom, yearto,prefix From company"
            cpyrs.Open(cmdsql, cn, ADODB.CursorTypeEnum.adOpenStatic)
            ' An empty Date holds only midnight, so a value that compares equal to "12:00:00 AM"
            ' is treated as not supplied.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                ' The company table's yearfrom and yearto become the default range for this
                ' report.
                cdt1 = cpyrs!yearfrom
                cdt1.AddDays(-1)
                cdt2 = cpyrs!yearto
                cdt1.AddDays(1)
                tmpfrmdt = cpyrs!yearfrom
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If

            cpyrs.Close()

            ' A dialog result of 5 ends the method at once with nothing returned.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                cn.Close()
                Exit Function
            End If
        Else
            ' With the universal report date, the dialog appears only when either date is missing;
            ' otherwise the caller's dates are used as they are.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    cn.Close()
                    Exit Function
                End If
            End If
        End If

        ' The dates are rendered month-first for the #...# date literals in the Access-style SQL
        ' below, so 5 March 2024 becomes "03/05/2024".
        frmdt = Format(cdt1, "MM/dd/yyyy")
        todt = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1 : cddt2 = cdt2

        If Not IsDate(cdt1) Then cn.Close() : Exit Function
        If Not IsDate(cdt2) Then cn.Close() : Exit Function

        Dim pwhere As String
        Dim piTypeSQL As String
        Dim rptleg As String
        Dim rptlegendsql, msg As String

        Dim piRejectCriteria As String
        Dim SqlDesc As String

        ' Only parties with accounttype 2 are offered, and rptleg supplies the three choices ALL,
        ' SETTLED and UNSETTLED that are read back from MSHFlexGrid2 rows 1 to 3.
        cmdsql = "Select pname,pcode From Party  where party.accounttype = (2) order By pname"
        pwhere = "1"
        piRejectCriteria = "3000,1000"
        piTypeSQL = "SELECT PARTY"
        rptleg = "|SL|ALL,SETTLED,UNSETTLED"
        rptlegendsql = "SELECT TYPE"
        SqlDesc = "3000"
        msg = "Select Invoice Type Party Wise Report"
        Sk_LoadCusparty(cmdsql, 0, piTypeSQL, piRejectCriteria, pwhere, 1, cn, 0, "", "", rptleg, 1, rptlegendsql, SqlDesc, pwhere, 2, cn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, msg, "", "", False)

        Dim fbc As Integer
        Dim CardQty As Integer
        Dim tfbc As Object
        Dim cardname As String

        ' A ticked reject box closes the connection and falls through to End Function, so the
        ' caller receives nothing.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            cn.Close()
        Else
            ' A row count of -1 or 1 (a header row only) means there are no parties to choose
            ' from, so the report stops.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = -1 Then cn.Close() : Exit Function
            fbc = 0
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then cn.Close() : Exit Function
            ' Column 1 holds 1 for a ticked party and column 2 holds its name, which is quoted
            ' with inner quotes doubled, so O'Neil becomes 'O''Neil' and two picks give
            ' 'A','O''Neil'.
            For tfbc = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If CDbl(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(tfbc, 1)) = 1 Then
                    If cardname = "" Then
                        cardname = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(tfbc, 2), "'", "''") & "'"
                    Else
                        cardname = cardname + "," + "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(tfbc, 2), "'", "''") & "'"
                    End If
                    CardQty = CardQty + 1
                    fbc = fbc + 1
                End If
            Next
            ' When no party is ticked, every listed party is put into the IN list instead.
            If fbc = 0 Then
                For tfbc = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If cardname = "" Then
                        cardname = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(tfbc, 2), "'", "''") & "'"
                    Else
                        cardname = cardname + "," + "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(tfbc, 2), "'", "''") & "'"
                    End If
                    CardQty = CardQty + 1
                Next tfbc
            End If

            Dim purhsql As String
            Dim transhsql As String
            Dim checksql As String

            ' The first of rows 1 to 3 flagged 1 decides the filter: ALL adds no settlement
            ' condition, SETTLED requires a Settleddate and UNSETTLED requires it to be null.
            If CDbl(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(1, 1)) = 1 Then 'ALL
                ' Purchase-side claims match a purchase on both Type and PSno, and the serial is
                ' shown as Type-sno.
                purhsql = "SELECT Party.Pname As Party,Claim.Claimno As Claimno, Claim.Claimdate As Claimdate, purchase.invno As Invno, purchase.invdate As Invdate , Purchase.Type + '-' + purchase.sno As Sno, purchase.sdate As Sdate, product.pname As Product, Claimdetail.Matter As Matter, Claimdetail.Amount As Amount, Claim.Remarks As Remarks, Claim.Settleddate As Settleddate,Claim.settledamount As settledamount, Claim.settledmatter As Stmatter FROM (((Claim INNER JOIN Claimdetail ON Claim.Claimno = Claimdetail.Claimno) INNER JOIN purchase ON (Claim.Type = purchase.type) AND (Claim.PSno = purchase.sno)) INNER JOIN product ON Claimdetail.Pno1 = product.pno1) INNER JOIN party ON Claim.Pcode = party.pcode Where Party.Pname In (" & cardname & ") And Claim.CLaimdate Between #" & frmdt & "# And #" & todt & "#"
                ' The transfer-in query returns the same columns in the same order as the purchase
                ' query, which the UNION below depends on.
                transhsql = "SELECT Party.Pname As Party,Claim.Claimno As Claimno, Claim.Claimdate As Claimdate, Transferin.invno As Invno, Transferin.invdate As Invdate , Transferin.Type + '-' + Transferin.sno As Sno, Transferin.sdate As Sdate, product.pname As Product, Claimdetail.Matter As Matter, Claimdetail.Amount As Amount, Claim.Remarks As Remarks, Claim.Settleddate As Settleddate,Claim.settledamount As settledamount, Claim.settledmatter As Stmatter FROM (((Claim INNER JOIN Claimdetail ON Claim.Claimno = Claimdetail.Claimno) INNER JOIN Transferin ON (Claim.Type = Transferin.type) AND (Claim.PSno = Transferin.sno)) INNER JOIN product ON Claimdetail.Pno1 = product.pno1) INNER JOIN party ON Claim.Pcode = party.pcode Where Party.Pname In (" & cardname & ") And Claim.CLaimdate Between #" & frmdt & "# And #" & todt & "#"
            ElseIf CDbl(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(2, 1)) = 1 Then 'SETTLED
                purhsql = "SELECT Party.Pname As Party,Claim.Claimno As Claimno, Claim.Claimdate As Claimdate, purchase.invno As Invno, purchase.invdate As Invdate , Purchase.Type + '-' + purchase.sno As Sno, purchase.sdate As Sdate, product.pname As Product, Claimdetail.Matter As Matter, Claimdetail.Amount As Amount, Claim.Remarks As Remarks, Claim.Settleddate As Settleddate,Claim.settledamount As settledamount, Claim.settledmatter As Stmatter FROM (((Claim INNER JOIN Claimdetail ON Claim.Claimno = Claimdetail.Claimno) INNER JOIN purchase ON (Claim.Type = purchase.type) AND (Claim.PSno = purchase.sno)) INNER JOIN product ON Claimdetail.Pno1 = product.pno1) INNER JOIN party ON Claim.Pcode = party.pcode Where Party.Pname In (" & cardname & ") And Claim.CLaimdate Between #" & frmdt & "# And #" & todt & "# And Claim.Settleddate is Not Null"
                transhsql = "SELECT Party.Pname As Party,Claim.Claimno As Claimno, Claim.Claimdate As Claimdate, Transferin.invno As Invno, Transferin.invdate As Invdate , Transferin.Type + '-' + Transferin.sno As Sno, Transferin.sdate As Sdate, product.pname As Product, Claimdetail.Matter As Matter, Claimdetail.Amount As Amount, Claim.Remarks As Remarks, Claim.Settleddate As Settleddate,Claim.settledamount As settledamount, Claim.settledmatter As Stmatter FROM (((Claim INNER JOIN Claimdetail ON Claim.Claimno = Claimdetail.Claimno) INNER JOIN Transferin ON (Claim.Type = Transferin.type) AND (Claim.PSno = Transferin.sno)) INNER JOIN product ON Claimdetail.Pno1 = product.pno1) INNER JOIN party ON Claim.Pcode = party.pcode Where Party.Pname In (" & cardname & ") And Claim.CLaimdate Between #" & frmdt & "# And #" & todt & "# And Claim.Settleddate is Not Null"
            ElseIf CDbl(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(3, 1)) = 1 Then  'UNSETTLED
                purhsql = "SELECT Party.Pname As Party,Claim.Claimno As Claimno, Claim.Claimdate As Claimdate, purchase.invno As Invno, purchase.invdate As Invdate , Purchase.Type + '-' + purchase.sno As Sno, purchase.sdate As Sdate, product.pname As Product, Claimdetail.Matter As Matter, Claimdetail.Amount As Amount, Claim.Remarks As Remarks, Claim.Settleddate As Settleddate,Claim.settledamount As settledamount, Claim.settledmatter As Stmatter FROM (((Claim INNER JOIN Claimdetail ON Claim.Claimno = Claimdetail.Claimno) INNER JOIN purchase ON (Claim.Type = purchase.type) AND (Claim.PSno = purchase.sno)) INNER JOIN product ON Claimdetail.Pno1 = product.pno1) INNER JOIN party ON Claim.Pcode = party.pcode Where Party.Pname In (" & cardname & ") And Claim.CLaimdate Between #" & frmdt & "# And #" & todt & "# And Claim.Settleddate is Null"
                transhsql = "SELECT Party.Pname As Party,Claim.Claimno As Claimno, Claim.Claimdate As Claimdate, Transferin.invno As Invno, Transferin.invdate As Invdate , Transferin.Type + '-' + Transferin.sno As Sno, Transferin.sdate As Sdate, product.pname As Product, Claimdetail.Matter As Matter, Claimdetail.Amount As Amount, Claim.Remarks As Remarks, Claim.Settleddate As Settleddate,Claim.settledamount As settledamount, Claim.settledmatter As Stmatter FROM (((Claim INNER JOIN Claimdetail ON Claim.Claimno = Claimdetail.Claimno) INNER JOIN Transferin ON (Claim.Type = Transferin.type) AND (Claim.PSno = Transferin.sno)) INNER JOIN product ON Claimdetail.Pno1 = product.pno1) INNER JOIN party ON Claim.Pcode = party.pcode Where Party.Pname In (" & cardname & ") And Claim.CLaimdate Between #" & frmdt & "# And #" & todt & "# And Claim.Settleddate is Null"
            End If

            ' UNION merges both sources and drops identical rows, and ordering by the Party,
            ' Claimdate and Claimno aliases groups the output party by party.
            checksql = purhsql + " UNION " + transhsql + " Order By Party,Claimdate,Claimno"
            ' A new stack entry records a report tag, the form, the connection string, both date
            ' forms, the query and the party list for this run.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "OTHER REPORT CLAIM REGISTER|PMS|" & 3
            DispRecord(DispStack, 1) = myForm
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = CStr(cdt1)
            DispRecord(DispStack, 4) = CStr(cdt2)
            DispRecord(DispStack, 5) = frmdt
            DispRecord(DispStack, 6) = todt
            DispRecord(DispStack, 7) = checksql
            DispRecord(DispStack, 8) = cardname
            SK_ClaimRegister(myForm, constring, cdt1, cdt2, frmdt, todt, checksql, cardname, LoginOperator)

            ' DispStack is passed by value, so the incremented counter reaches the caller only
            ' through the "1" entry of retval11, with the records under "2".
            retval11.Clear()
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            cn.Close()
            Return retval11
        End If

    End Function

End Class
