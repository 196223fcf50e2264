' Builds and hands off a claim register for supplier claims. It first settles a date range from
' the caller's dates, the company's financial year or Sk_CallDateDialog. It then shows
' SK_FrmCusparty so the user can pick parties and a settlement filter. From those picks it builds
' one UNION query covering claims raised against purchase and transfer-in documents, and passes it
' to SK_ClaimRegisterSK_ClaimRegister_Main. The fields cdt1, cdt2 and h_cdt1 and the grids on
' SK_FrmCusparty are state shared with the other methods. Sk_LoadCusparty must run before those
' grids are read.
Partial Public Class PmsRenrevia4
    Public Sub SK_ClaimRegister_Main_g170318(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' A runtime error does not stop the method; execution moves on to the next statement, so
        ' later steps still run after a failed query or grid read.
        On Error Resume Next
        Dim sql, fromDate, toDate, keyColumn, partyWidths, partyCaption, typeList, typeCaption, typeWidths, selectedCount, rowIndex, partyList, partyCount, purchaseSql, transferSql, finalSql
        Dim conn As New ADODB.Connection
        conn.Open(constring)
        ' Empties the caller's grid, both rows and columns, before the report is rebuilt into it.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_Cols(0)
        Dim formRef = myform
        Dim rsTemp As New ADODB.Recordset
        ' The working range lives in the fields cdt1 and cdt2, which the checks below read and
        ' which are passed on at the end.
        cdt1 = cddt1
        cdt2 = cddt2
        Dim rsCompany As ADODB.Recordset
        ' When UseReportDateUniv is False, the company table supplies the default range through
        ' its yearfrom and yearto columns.
        If UseReportDateUniv = False Then
            rsCompany = New ADODB.Recordset
            sql = "SELECT yearfrom, yearto,prefix From company"
            rsCompany.Open(sql, conn, 3)
            ' A date that compares equal to "12:00:00 AM" has no date part, as a Date left at its
            ' default does, so it counts as unset just like a non-date.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                ' Falls back to the company's financial year as the report range.
                cdt1 = CDate(rsCompany("yearfrom").Value)
                cdt1.AddDays(-1)
                cdt2 = CDate(rsCompany("yearto").Value)
                cdt1.AddDays(1)
                ' h_cdt1 keeps the unadjusted year start for other code that reads the field.
                h_cdt1 = CDate(rsCompany("yearfrom").Value)
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rsCompany.Close()
            ' In this branch the date dialog is always shown, whether the dates came from the
            ' caller or from the company year.
            Call Sk_CallDateDialog(constring, 0)
        Else
            ' With UseReportDateUniv set, the dialog is shown only when a date is missing.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                Call Sk_CallDateDialog(constring, 0)
            End If
        End If
        ' Month-first text is needed because these values go between # delimiters in the Jet-style
        ' SQL below, which reads such literals month first.
        fromDate = Format(cdt1, "MM/dd/yyyy")
        toDate = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        ' Stops when the dialog still leaves a value that is not a date.
        If IsDate(cdt1) = False Then Exit Sub
        If IsDate(cdt2) = False Then Exit Sub
        ' Only parties with accounttype 2 are offered, sorted by name; keyColumn and the width
        ' string set up the picker's columns.
        sql = "Select pname,pcode From Party  where party.accounttype = (2) order By pname"
        keyColumn = "1"
        partyWidths = "3000,1000"
        partyCaption = "SELECT PARTY"
        ' The three comma-separated choices match rows 1 to 3 of MSHFlexGrid2, which are tested
        ' further down: all, settled, unsettled.
        typeList = "|SL|ALL,SETTLED,UNSETTLED"
        typeCaption = "SELECT TYPE"
        typeWidths = "3000"
        ' Shows SK_FrmCusparty with a party grid and a type grid; every read of SK_FrmCusparty
        ' below depends on this call having run.
        Call Sk_LoadCusparty(sql, 0, partyCaption, partyWidths, keyColumn, 1, conn, 0, "", "", typeList, 1, typeCaption, typeWidths, keyColumn, 2, conn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
        ' The reject checkbox jumps to apk, which only closes the connection, so no report is
        ' produced.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then GoTo apk
        ' A row count of -1 or 1 (header only) means there is no party to choose from.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = -1 Then Exit Sub
        selectedCount = 0
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then Exit Sub
        ' Column 1 holds 1 for ticked rows and column 2 holds the party name; each name is quoted
        ' with inner quotes doubled, so ticking A and B' yields 'A','B'''.
        For rowIndex = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(rowIndex, 1) = 1 Then
                If partyList = "" Then
                    partyList = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(rowIndex, 2), "'", "''") & "'"
                Else
                    partyList = partyList & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(rowIndex, 2), "'", "''") & "'"
                End If
                partyCount = partyCount + 1
                selectedCount = selectedCount + 1
            End If
        Next
        ' When no row is ticked, every listed party goes into the IN list.
        If selectedCount = 0 Then
            For rowIndex = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If partyList = "" Then
                    partyList = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(rowIndex, 2), "'", "''") & "'"
                Else
                    partyList = partyList & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(rowIndex, 2), "'", "''") & "'"
                End If
                partyCount = partyCount + 1
            Next
        End If
        ' The first ticked type row decides the filter; row 1 adds no settlement condition.
        If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 1 Then
            ' Claim lines are joined to purchase on Type plus PSno, to product on Pno1 and to
            ' party on Pcode; Sno shows type and serial joined by a dash.
            purchaseSql = "SELECT Party.Pname As Party,Claim.Claimno As Claimno, Claim.Claimdate As Claimdate, purchase.invno As Invno, purchase.invdate As Invdate , Purchase.Type + '-' + purchase.sno As Sno, purchase.sdate As Sdate, product.pname As Product, Claimdetail.Matter As Matter, Claimdetail.Amount As Amount, Claim.Remarks As Remarks, Claim.Settleddate As Settleddate,Claim.settledamount As settledamount, Claim.settledmatter As Stmatter FROM (((Claim INNER JOIN Claimdetail ON Claim.Claimno = Claimdetail.Claimno) INNER JOIN purchase ON (Claim.Type = purchase.type) AND (Claim.PSno = purchase.sno)) INNER JOIN product ON Claimdetail.Pno1 = product.pno1) INNER JOIN party ON Claim.Pcode = party.pcode Where Party.Pname In (" & partyList & ") And Claim.CLaimdate Between #" & fromDate & "# And #" & toDate & "#"
            ' Same columns in the same order as the purchase query, so the two can be combined
            ' with UNION.
            transferSql = "SELECT Party.Pname As Party,Claim.Claimno As Claimno, Claim.Claimdate As Claimdate, Transferin.invno As Invno, Transferin.invdate As Invdate , Transferin.Type + '-' + Transferin.sno As Sno, Transferin.sdate As Sdate, product.pname As Product, Claimdetail.Matter As Matter, Claimdetail.Amount As Amount, Claim.Remarks As Remarks, Claim.Settleddate As Settleddate,Claim.settledamount As settledamount, Claim.settledmatter As Stmatter FROM (((Claim INNER JOIN Claimdetail ON Claim.Claimno = Claimdetail.Claimno) INNER JOIN Transferin ON (Claim.Type = Transferin.type) AND (Claim.PSno = Transferin.sno)) INNER JOIN product ON Claimdetail.Pno1 = product.pno1) INNER JOIN party ON Claim.Pcode = party.pcode Where Party.Pname In (" & partyList & ") And Claim.CLaimdate Between #" & fromDate & "# And #" & toDate & "#"

        ElseIf SK_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 1) = 1 Then
            ' Settled claims are those with a Settleddate.
            purchaseSql = "SELECT Party.Pname As Party,Claim.Claimno As Claimno, Claim.Claimdate As Claimdate, purchase.invno As Invno, purchase.invdate As Invdate , Purchase.Type + '-' + purchase.sno As Sno, purchase.sdate As Sdate, product.pname As Product, Claimdetail.Matter As Matter, Claimdetail.Amount As Amount, Claim.Remarks As Remarks, Claim.Settleddate As Settleddate,Claim.settledamount As settledamount, Claim.settledmatter As Stmatter FROM (((Claim INNER JOIN Claimdetail ON Claim.Claimno = Claimdetail.Claimno) INNER JOIN purchase ON (Claim.Type = purchase.type) AND (Claim.PSno = purchase.sno)) INNER JOIN product ON Claimdetail.Pno1 = product.pno1) INNER JOIN party ON Claim.Pcode = party.pcode Where Party.Pname In (" & partyList & ") And Claim.CLaimdate Between #" & fromDate & "# And #" & toDate & "# And Claim.Settleddate is Not Null"
            transferSql = "SELECT Party.Pname As Party,Claim.Claimno As Claimno, Claim.Claimdate As Claimdate, Transferin.invno As Invno, Transferin.invdate As Invdate , Transferin.Type + '-' + Transferin.sno As Sno, Transferin.sdate As Sdate, product.pname As Product, Claimdetail.Matter As Matter, Claimdetail.Amount As Amount, Claim.Remarks As Remarks, Claim.Settleddate As Settleddate,Claim.settledamount As settledamount, Claim.settledmatter As Stmatter FROM (((Claim INNER JOIN Claimdetail ON Claim.Claimno = Claimdetail.Claimno) INNER JOIN Transferin ON (Claim.Type = Transferin.type) AND (Claim.PSno = Transferin.sno)) INNER JOIN product ON Claimdetail.Pno1 = product.pno1) INNER JOIN party ON Claim.Pcode = party.pcode Where Party.Pname In (" & partyList & ") And Claim.CLaimdate Between #" & fromDate & "# And #" & toDate & "# And Claim.Settleddate is Not Null"

        ElseIf SK_FrmCusparty.MSHFlexGrid2.TextMatrix(3, 1) = 1 Then
            ' Unsettled claims are those with no Settleddate.
            purchaseSql = "SELECT Party.Pname As Party,Claim.Claimno As Claimno, Claim.Claimdate As Claimdate, purchase.invno As Invno, purchase.invdate As Invdate , Purchase.Type + '-' + purchase.sno As Sno, purchase.sdate As Sdate, product.pname As Product, Claimdetail.Matter As Matter, Claimdetail.Amount As Amount, Claim.Remarks As Remarks, Claim.Settleddate As Settleddate,Claim.settledamount As settledamount, Claim.settledmatter As Stmatter FROM (((Claim INNER JOIN Claimdetail ON Claim.Claimno = Claimdetail.Claimno) INNER JOIN purchase ON (Claim.Type = purchase.type) AND (Claim.PSno = purchase.sno)) INNER JOIN product ON Claimdetail.Pno1 = product.pno1) INNER JOIN party ON Claim.Pcode = party.pcode Where Party.Pname In (" & partyList & ") And Claim.CLaimdate Between #" & fromDate & "# And #" & toDate & "# And Claim.Settleddate is Null"
            transferSql = "SELECT Party.Pname As Party,Claim.Claimno As Claimno, Claim.Claimdate As Claimdate, Transferin.invno As Invno, Transferin.invdate As Invdate , Transferin.Type + '-' + Transferin.sno As Sno, Transferin.sdate As Sdate, product.pname As Product, Claimdetail.Matter As Matter, Claimdetail.Amount As Amount, Claim.Remarks As Remarks, Claim.Settleddate As Settleddate,Claim.settledamount As settledamount, Claim.settledmatter As Stmatter FROM (((Claim INNER JOIN Claimdetail ON Claim.Claimno = Claimdetail.Claimno) INNER JOIN Transferin ON (Claim.Type = Transferin.type) AND (Claim.PSno = Transferin.sno)) INNER JOIN product ON Claimdetail.Pno1 = product.pno1) INNER JOIN party ON Claim.Pcode = party.pcode Where Party.Pname In (" & partyList & ") And Claim.CLaimdate Between #" & fromDate & "# And #" & toDate & "# And Claim.Settleddate is Null"

        End If
        ' UNION drops identical rows from the two halves; the ORDER BY uses the column aliases to
        ' group by party, then date, then claim number.
        finalSql = "" & purchaseSql & " UNION " & transferSql & " Order By Party,Claimdate,Claimno"
        formRef = Nothing
        ' The connection is closed before the hand-off, since only constring and the finished SQL
        ' are passed on.
        If conn.State = 1 Then conn.Close()
        ' Both the Date values and their formatted text are passed, along with the quoted party
        ' list, for the report step.
        Call SK_ClaimRegisterSK_ClaimRegister_Main(myform, constring, cdt1, cdt2, fromDate, toDate, finalSql, partyList, LoginOperator)
' Reached after the hand-off and on a reject; State 1 means open, so the connection is closed only
' if still open.
apk:
        If conn.State = 1 Then conn.Close()
    End Sub
End Class
