Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Imports ADODB
Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' Builds the SQL for the sale register and lays out the header row of the grid passed as
    ''' P_Tgt. It returns the SQL text and hands column positions back through the ByRef parameters
    ''' P_TC, P_DC, P_FC, P_Acr, P_Acr1 and P_LC1 to P_LC7. The code that fills the grid uses these
    ''' positions to place each figure. The dates go inside # delimiters, so they must already be in
    ''' a form the database reads as a date literal. P_TParty and P_TBSr are put straight into In
    ''' (...), so each must already be a quoted, comma-separated list.
    ''' </summary>
    Public Function Sk_PrepareSaleRegisterSql(ByVal P_Tgt As Object, ByRef P_Rt1 As Int32, ByRef P_Rt2 As Int32, ByRef P_Rt3 As Int32, ByRef P_Rt4 As Int32, ByRef P_Rt5 As Int32, ByVal P_GPBS As Object, ByVal P_SRET As Int32, ByVal P_CDT As Integer, ByVal P_RTYPE As Int32, ByVal constring As String, ByRef P_TC As Int32, ByRef P_DC As Int32, ByRef P_FC As Int32, _
                                    ByRef P_LC1 As Int32, ByRef P_LC2 As Int32, _
                                  ByRef P_LC2A As Int32, _
                                     ByRef P_LC3 As Int32, _
                                     ByRef P_LC4 As Int32, _
                                     ByRef P_LC5 As Int32, _
                                   ByRef P_LC6 As Int32, _
                                   ByRef P_LC7 As Int32, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal P_TParty As String, ByVal P_BL As Object, ByRef P_Acr As Int32, ByRef P_Acr1 As Int32, ByVal P_OPTNAME As Object, ByVal P_ClRt1 As Object, ByVal P_ClRt2 As Int32, ByVal P_ClRt3 As Int32, ByVal P_DRt As Object, ByVal P_GBDM As Object, ByVal P_TBSr As Object) As Object
        '=============================================================================================================================
        '                            THIS FUNCTION IS USED TO Sale REGISTER
        '=============================================================================================================================
        Dim s1 As String, S2 As String, S3 As String, S4 As String, S5 As String
        Dim si As String, S1A As String, S1B As String, S1C As String, S2A As String, S11 As String, S12 As String
        Dim S6 As String, S7 As String, s8 As String, S9 As String, S10 As String
        Dim S13 As String, S14 As String, S15 As String
        Dim CDT As Int32
        Dim j As Int32, k As Int32
        Dim IgstCol As Int32, CessCol As Int32
        ' Any failing statement is skipped, not raised. A missing Parameter field or a failed
        ' query leaves the strings or grid partly built, and the function still returns whatever
        ' S2A holds.
        On Error Resume Next
        Dim ooPmsErrorLog As New clsPmsErrorLog
        Dim adoConn As New ADODB.Connection
        ' This one connection serves the Parameter lookup and the tax-account query. It is closed
        ' just before the return.
        adoConn.Open(constring)
        Dim rsT As New ADODB.Recordset
        ' The filter Pcode = (0) keeps only rows whose party code is 0. This gives a fixed first
        ' member that another query can be UNIONed onto when only one source is wanted.
        S1A = "SELECT Distinct party.pname As Accname,Party.Pcode As Accno " & _
              "FROM ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN taxplan ON saledetail.taxper = taxplan.taxname) INNER JOIN party ON taxplan.account = party.pcode Where Party.Pcode = (0)"
        ' Lists each distinct tax account used by sale lines in the period. The route is sale
        ' detail to tax plan by tax name, then to the party named as the tax plan's account.
        s1 = "SELECT Distinct party.pname As Accname,Party.Pcode As Accno " & _
             "FROM ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) INNER JOIN taxplan ON saledetail.taxper = taxplan.taxname) INNER JOIN party ON taxplan.account = party.pcode Where Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
        ' Same account list as above, but for transfer-out lines in the period.
        S2 = "SELECT Distinct party.pname As Accname,Party.Pcode As Accno " & _
             "FROM ((Transferout INNER JOIN Transferoutdetail ON Transferout.invno = Transferoutdetail.invno) INNER JOIN taxplan ON Transferoutdetail.taxper = taxplan.taxname) INNER JOIN party ON taxplan.account = party.pcode Where Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
        ' Credit-note lines link to the tax plan through taxtype, not taxper.
        S7 = "SELECT Distinct party.pname As Accname,Party.Pcode As Accno " & _
             "FROM ((Credit INNER JOIN Creditdetail ON Credit.Creditno = Creditdetail.Creditno) INNER JOIN taxplan ON Creditdetail.taxtype = taxplan.taxname) INNER JOIN party ON taxplan.account = party.pcode Where Credit.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
        ' This is the fallback account list. It is replaced below when P_RTYPE is 1, 2 or 3.
        S3 = s1 & " Union " & S2 & " Order By Accname"
        ' P_RTYPE picks the sources: 1 is sales only, 2 is transfer-outs only, 3 is both. The line
        ' query S2A below uses the same mapping, so the account columns match the lines fetched.
        If Val(P_RTYPE) = 1 Then
            S3 = S1A & " UNION " & s1 & ""
        ElseIf Val(P_RTYPE) = 2 Then
            S3 = S1A & " UNION " & S2 & ""
        ElseIf Val(P_RTYPE) = 3 Then
            S3 = s1 & " Union " & S2 & ""
        End If

        ' With P_CDT = 1, the credit-note accounts are added so that credit-note tax lands in a
        ' column of its own.
        If P_CDT = 1 Then
            If S3 = "" Then
                S3 = S1A & " UNION " & S7 & ""
            Else
                S3 = S3 & " UNION " & S7 & ""
            End If
        End If
        ' Sorting by Accname sets the left-to-right order of the account column groups built
        ' later.
        S3 = S3 & " order By Accname"
        rsT = Nothing
        rsT = New ADODB.Recordset
        ' Only the current row of Parameter is read. It supplies the invoice-number prefixes for
        ' sales and transfer-outs.
        rsT.Open("Select * From Parameter", adoConn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        ' S6 becomes a quoted SQL literal that goes in front of Sale.Invno. For example, a stored
        ' word SR gives 'SR-', so invoice 123 shows as SR-123. An empty word gives '', which
        ' leaves the number unchanged.
        If rsT.Fields("SaleReportWord").Value <> "" Then
            S6 = "'" & rsT.Fields("SaleReportWord").Value & "-'"
        Else
            S6 = "''"
        End If
        ' S4 is the same kind of prefix literal, used for transfer-out numbers.
        If rsT.Fields("ToutReportWord").Value <> "" Then
            S4 = "'" & rsT.Fields("ToutReportWord").Value & "-'"
        Else
            S4 = "''"
        End If
        If IsNothing(rsT) = False Then
            If rsT.State = ADODB.ObjectStateEnum.adStateOpen Then
                rsT.Close()
            End If
            rsT = Nothing
        End If
        ' P_Rt1 = 3 is the party-wise layout. Only then are lines limited to the parties in
        ' P_TParty.
        If Val(P_Rt1) = 3 Then
            ' A non-blank P_TBSr limits sale invoices to those whose first P_BL characters appear
            ' in that list. Transfer-out and credit filters never get this series condition.
            If LTrim(RTrim(P_TBSr)) <> "" Then
                S14 = "Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Party.Pname In (" & P_TParty & ") And Left(Sale.Invno,'" & P_BL & "') In (" & P_TBSr & ")"
            Else
                S14 = "Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Party.Pname In (" & P_TParty & ")"
            End If
            ' Transfer-out filter: the date range plus the party list.
            S13 = "Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Party.Pname In (" & P_TParty & ")"
            ' Credit-note filter: the date range plus the party list.
            S15 = "Credit.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Party.Pname In (" & P_TParty & ")"
        Else
            If LTrim(RTrim(P_TBSr)) <> "" Then
                S14 = "Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Left(Sale.Invno,'" & P_BL & "') In (" & P_TBSr & ")"
            Else
                S14 = "Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
            End If
            S13 = "Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
            S15 = "Credit.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
        End If
        ' S1 comes first in every UNION. Its Where clause keeps only sale rows with party 0 and
        ' product 0, and its alias list fixes the column names for the whole result. Every later
        ' SELECT must give the same number of columns in the same order. Mrp takes orgmrp when it
        ' is non-zero, otherwise mrp.
        S1 = "SELECT 'A' As Type2,'1' As Type1,'0' As Type," & S6 & " + Sale.Invno As Invno,'BLANK' As BSr,Len(Sale.Invno) As Linv,Format(Sale.Invdate,'MMM YY') As SMonth,Sale.Invdate As Invdate,Party.Pname As Party,Saledetail.Pno1 As Pno1,Saledetail.Batchno As Batchno" & _
        ",Saledetail.taxper As Taxper,Taxplan.Account As Accno, party_1.pname As Accname, Taxplan.orderby As Slno," & _
        " Taxplan.TaxOnRate As TaxOnRate, Taxplan.TaxOnFree As TaxonFree," & _
        " Saledetail.Quantity AS Qty, Saledetail.freequantity AS Free," & _
        " Saledetail.rate As Rate, iif(Saledetail.orgmrp<>0,saledetail.orgmrp,Saledetail.mrp) As Mrp, Saledetail.discount AS Discount," & _
        " Taxplan.[percent] As [percent], Taxplan.afterbefore As afterbefore," & _
        " Taxplan.LessPerOnAmt As LessPerOnAmt, Taxplan.CalculateOn As CalculateOn,TaxPlan.reimbursable As reimbursable,Taxplan.taxsur As taxsur, party.bstno As bstno,Party.City As City,Saledetail.RecPos As RecPos" & _
        ",Sale.Total As InvTotal,Sale.ProdWisediscount As InvDis,Sale.cashdiscount As InvCDis  ,Sale.frieght As Frieght,Sale.OtherAdj As OtherAdj,Sale.Roundedoff As Rndoff,Sale.Gross As Gross,Saledetail.discountper As Disper,Saledetail.Amount As NAmt, taxplanstructure.GSTTYPE" & _
        " FROM ((((Sale INNER JOIN party ON Sale.pcode = party.pcode) INNER JOIN Saledetail ON Sale.Invno = Saledetail.Invno) INNER JOIN Taxplan ON Saledetail.taxper = Taxplan.taxname)INNER JOIN party AS party_1 ON Taxplan.account = party_1.pcode)" & _
        "LEFT JOIN taxplanstructure ON party_1.pcode = taxplanstructure.AccountNo Where Sale.Pcode = (0) And Saledetail.Pno1 = (0)"
        ' Sale lines carry Type1 '2' and Type '1'. BSr comes from an iif over the first P_BL
        ' characters of the invoice number, with 'BLANK' as the other branch. These rows use the
        ' S14 filter built above.
        S5 = "SELECT 'A' As Type2,'2' As Type1,'1' As Type," & S6 & " + Sale.Invno As Invno,iif(Left(Sale.Invno,'" & P_BL & "')<>null,Left(Sale.Invno,'" & P_BL & "'),'BLANK') As BSr,Len(Sale.Invno) As Linv,Format(Sale.Invdate,'MMM YY') As SMonth,Sale.Invdate As Invdate,Party.Pname As Party,Saledetail.Pno1 As Pno1,Saledetail.Batchno As Batchno" & _
        ",Saledetail.taxper As Taxper,Taxplan.Account As Accno, party_1.pname As Accname, Taxplan.orderby As Slno," & _
        " Taxplan.TaxOnRate As TaxOnRate, Taxplan.TaxOnFree As TaxonFree," & _
        " Saledetail.Quantity AS Qty, Saledetail.freequantity AS Free," & _
        " Saledetail.rate As Rate, iif(saledetail.orgmrp<>0,saledetail.orgmrp,Saledetail.mrp) As Mrp, Saledetail.discount AS Discount," & _
        " Taxplan.[percent] As [percent], Taxplan.afterbefore As afterbefore," & _
        " Taxplan.LessPerOnAmt As LessPerOnAmt, Taxplan.CalculateOn As CalculateOn,TaxPlan.reimbursable As reimbursable,Taxplan.taxsur As taxsur, party.bstno As bstno,Party.City As City,Saledetail.RecPos As RecPos " & _
        " ,Sale.Total As InvTotal,Sale.ProdWisediscount As InvDis,Sale.cashdiscount As InvCDis,Sale.frieght As Frieght,Sale.OtherAdj As OtherAdj,Sale.Roundedoff As Rndoff,Sale.Gross As Gross,Saledetail.discountper As Disper,Saledetail.Amount As NAmt, taxplanstructure.GSTTYPE" & _
        " FROM ((((Sale INNER JOIN party ON Sale.pcode = party.pcode) INNER JOIN Saledetail ON Sale.Invno = Saledetail.Invno) INNER JOIN Taxplan ON Saledetail.taxper = Taxplan.taxname) INNER JOIN party AS party_1 ON Taxplan.account = party_1.pcode)" & _
        "LEFT JOIN taxplanstructure ON party_1.pcode = taxplanstructure.AccountNo Where " & S14 & ""
        ' Sales-return lines link to sale invoices through salesreturndetail.Creditno. They take
        ' invoice totals from the sale's c-prefixed columns, set NAmt and InvCDis to '0', and are
        ' tagged Type2 'SALES RETURN', Type1 '3' and Type '2'.
        s8 = "SELECT 'SALES RETURN' As Type2,'3' As Type1,'2' As Type," & S6 & " + Sale.Invno As Invno,iif(Left(Sale.Invno,'" & P_BL & "')<>null,Left(Sale.Invno,'" & P_BL & "'),'BLANK') As BSr,Len(Sale.Invno) As Linv,Format(Sale.Invdate,'MMM YY') As SMonth,Sale.Invdate As Invdate,Party.Pname As Party,salesreturndetail.Pno1 As Pno1,salesreturndetail.Batchno As Batchno" & _
        ",salesreturndetail.taxtype As Taxper,Taxplan.Account As Accno, party_1.pname As Accname, Taxplan.orderby As Slno," & _
        " Taxplan.TaxOnRate As TaxOnRate, Taxplan.TaxOnFree As TaxonFree," & _
        " salesreturndetail.Quantity AS Qty, salesreturndetail.quantityfree AS Free," & _
        "salesreturndetail.rate1 As Rate,salesreturndetail.mrp As Mrp,salesreturndetail.discount AS Discount," & _
        " Taxplan.[percent] As [percent], Taxplan.afterbefore As afterbefore," & _
        " Taxplan.LessPerOnAmt As LessPerOnAmt, Taxplan.CalculateOn As CalculateOn,TaxPlan.reimbursable As reimbursable,Taxplan.taxsur As taxsur, party.bstno As bstno,Party.City As City,salesreturndetail.Pno1 As RecPos " & _
        " ,Sale.camount As InvTotal,Sale.cproddiscount As InvDis,'0' As InvCDis,Sale.frieght As Frieght,Sale.OtherAdj As OtherAdj,Sale.croundedoff As Rndoff,Sale.cgross As Gross,salesreturndetail.discountper As Disper,'0' As NAmt, taxplanstructure.GSTTYPE" & _
        " FROM ((((Sale INNER JOIN party ON Sale.pcode = party.pcode) INNER JOIN salesreturndetail ON Sale.Invno = salesreturndetail.Creditno) INNER JOIN Taxplan ON salesreturndetail.taxtype = Taxplan.taxname) INNER JOIN party AS party_1 ON Taxplan.account = party_1.pcode)" & _
        "LEFT JOIN taxplanstructure ON party_1.pcode = taxplanstructure.AccountNo Where " & S14 & ""
        ' Returns are joined onto the sale lines only when P_SRET = 1.
        If P_SRET = 1 Then
            S10 = S5 & " UNION " & s8 & ""
        Else
            S10 = S5
        End If
        ' Transfer-out lines carry Type1 '4' and the S4 prefix. BSr is always 'BLANK', so series
        ' ordering does not separate them.
        S2 = "SELECT 'A' As Type2,'4' As Type1,'1' As Type," & S4 & " + Transferout.Invno As Invno,'BLANK' As BSr,Len(Transferout.Invno) As Linv,Format(Transferout.Invdate,'MMM YY') As SMonth,Transferout.Invdate As Invdate,Party.Pname As Party,Transferoutdetail.Pno1 As Pno1,Transferoutdetail.Batchno As Batchno" & _
        ",Transferoutdetail.taxper As Taxper,Taxplan.Account As Accno, party_1.pname As Accname, Taxplan.orderby As Slno," & _
        " Taxplan.TaxOnRate As TaxOnRate, Taxplan.TaxOnFree As TaxonFree," & _
        " Transferoutdetail.Quantity AS Qty, Transferoutdetail.freequantity AS Free," & _
        " Transferoutdetail.rate As Rate, iif(Transferoutdetail.Orgmrp<>0,Transferoutdetail.Orgmrp,Transferoutdetail.mrp) As Mrp, Transferoutdetail.discount AS Discount," & _
        " Taxplan.[percent] As [percent], Taxplan.afterbefore As afterbefore," & _
        " Taxplan.LessPerOnAmt As LessPerOnAmt, Taxplan.CalculateOn As CalculateOn,TaxPlan.reimbursable As reimbursable,Taxplan.taxsur As taxsur, party.bstno As bstno,Party.City As City,Transferoutdetail.RecPos As RecPos  ,Transferout.Total As InvTotal,Transferout.ProdWisediscount As InvDis,Transferout.cashdiscount As InvCDis,Transferout.frieght As Frieght,Transferout.OtherAdj As OtherAdj,Transferout.Roundedoff As Rndoff,Transferout.Gross As Gross,Transferoutdetail.discountper As Disper,Transferoutdetail.Amount As NAmt, taxplanstructure.GSTTYPE" & _
        " FROM ((((Transferout INNER JOIN party ON Transferout.pcode = party.pcode) INNER JOIN Transferoutdetail ON Transferout.Invno = Transferoutdetail.Invno) INNER JOIN Taxplan ON Transferoutdetail.taxper = Taxplan.taxname) INNER JOIN party AS party_1 ON Taxplan.account = party_1.pcode)" & _
        "LEFT JOIN taxplanstructure ON party_1.pcode = taxplanstructure.AccountNo Where " & S13 & " "

        ' Transfer-out returns link through toutreturndetail.Creditno. They are tagged Type1 '5'
        ' and otherwise follow the same shape as sales returns.
        S11 = "SELECT 'SALES RETURN' As Type2,'5' As Type1,'2' As Type," & S4 & " + Transferout.Invno As Invno,'BLANK' As BSr,Len(Transferout.Invno) As Linv,Format(Transferout.Invdate,'MMM YY') As SMonth,Transferout.Invdate As Invdate,Party.Pname As Party,toutreturndetail.Pno1 As Pno1,toutreturndetail.Batchno As Batchno" & _
        ",toutreturndetail.taxtype As Taxper,Taxplan.Account As Accno, party_1.pname As Accname, Taxplan.orderby As Slno," & _
        " Taxplan.TaxOnRate As TaxOnRate, Taxplan.TaxOnFree As TaxonFree," & _
        " toutreturndetail.Quantity AS Qty, toutreturndetail.quantityfree AS Free," & _
        " toutreturndetail.rate1 As Rate, toutreturndetail.mrp As Mrp, toutreturndetail.discount AS Discount," & _
        " Taxplan.[percent] As [percent], Taxplan.afterbefore As afterbefore," & _
        " Taxplan.LessPerOnAmt As LessPerOnAmt, Taxplan.CalculateOn As CalculateOn,TaxPlan.reimbursable As reimbursable,Taxplan.taxsur As taxsur, party.bstno As bstno,Party.City As City,toutreturndetail.Pno1 As RecPos " & _
        " ,Transferout.camount As InvTotal,Transferout.cproddiscount As InvDis,'0' As InvCDis,Transferout.frieght As Frieght,Transferout.OtherAdj As OtherAdj,Transferout.roundedoff As Rndoff,Transferout.CGross As Gross,toutreturndetail.discountper As Disper,'0' As NAmt, taxplanstructure.GSTTYPE" & _
        " FROM ((((Transferout INNER JOIN party ON Transferout.pcode = party.pcode) INNER JOIN toutreturndetail ON Transferout.Invno = toutreturndetail.Creditno) INNER JOIN Taxplan ON toutreturndetail.taxtype = Taxplan.taxname) INNER JOIN party AS party_1 ON Taxplan.account = party_1.pcode)" & _
        "LEFT JOIN taxplanstructure ON party_1.pcode = taxplanstructure.AccountNo Where " & S13 & ""
        ' As with sales, transfer-out returns are included only when P_SRET = 1.
        If P_SRET = 1 Then
            S12 = S2 & " UNION " & S11 & ""
        Else
            S12 = S2
        End If
        ' Credit-note lines carry Type1 '6' and Type '3'. Their numbers get a 'CDT-' prefix, BSr
        ' is empty and OtherAdj is '0'. Their period and party filter is S15.
        S9 = "SELECT 'CREDIT NOTE' As Type2,'6' As Type1,'3' As Type,'CDT-' + Credit.Creditno As Invno,'' As BSr,Len(Credit.Creditno) As Linv,Format(Credit.Creditdate,'MMM YY') As SMonth,Credit.Creditdate As Invdate,Party.Pname As Party,Creditdetail.Pno1 As Pno1,Creditdetail.Batchno As Batchno" & _
        ",Creditdetail.taxtype As Taxper,Taxplan.Account As Accno, party_1.pname As Accname, Taxplan.orderby As Slno," & _
        " Taxplan.TaxOnRate As TaxOnRate, Taxplan.TaxOnFree As TaxonFree," & _
        " Creditdetail.Quantity AS Qty, Creditdetail.quantityfree AS Free,Creditdetail.rate1 As Rate," & _
        " Creditdetail.mrp As Mrp, Creditdetail.discount AS Discount," & _
        " Taxplan.[percent] As [percent], Taxplan.afterbefore As afterbefore," & _
        " Taxplan.LessPerOnAmt As LessPerOnAmt, Taxplan.CalculateOn As CalculateOn,TaxPlan.reimbursable As reimbursable,Taxplan.taxsur As taxsur, party.bstno As bstno,Party.City As City,Creditdetail.AutoInc As RecPos " & _
        " ,Credit.amount As InvTotal,Credit.lessdiscount As InvDis,Credit.cashdiscountamt As InvCDis,Credit.freight As Frieght,'0' As OtherAdj,Credit.Roundedoff As Rndoff,Credit.Gross As Gross,Creditdetail.discountper As Disper,Creditdetail.Amount As NAmt, taxplanstructure.GSTTYPE" & _
        " FROM (((((Credit INNER JOIN party ON Credit.pcode = party.pcode) INNER JOIN Creditdetail ON Credit.Creditno = Creditdetail.Creditno) INNER JOIN Taxplan ON Creditdetail.taxtype = Taxplan.taxname) INNER JOIN party AS party_1 ON Taxplan.account = party_1.pcode)" & _
        " LEFT JOIN taxplanstructure ON party_1.pcode = taxplanstructure.AccountNo)Left Join district On Party.Partydistrict = District.Districtno" & _
        " Where " & S15 & ""
        ' S2A is set only for P_RTYPE 1, 2 or 3. It always starts with S1, so the first member
        ' defines the column layout.
        If Val(P_RTYPE) = 1 Then
            S2A = S1 & " UNION " & S10 & ""
        ElseIf Val(P_RTYPE) = 2 Then
            S2A = S1 & " UNION " & S12 & ""
        ElseIf Val(P_RTYPE) = 3 Then
            S2A = S1 & " UNION " & S10 & " UNION " & S12 & ""
        End If
        ' Credit notes are added after the chosen sources, matching the P_CDT rule used for the
        ' account columns.
        If P_CDT = 1 Then
            S2A = S2A & " UNION " & S9 & ""
        End If
        ' P_Rt1 = 1 is the date-wise layout. It has a single leading column whose caption comes
        ' from P_Rt2: 1 is DATE, 2 is WEEK, 3 is MONTH. Alignment 1 is left-centre in the flex
        ' grid.
        If Val(P_Rt1) = 1 Then
            P_Tgt.Clear()
            P_Tgt.Rows = 1 : P_Tgt.Cols = 1
            If Val(P_Rt2) = 1 Then
                P_Tgt.TextMatrix(0, 0) = "DATE"
                P_Tgt.ColWidth(0) = 1700 : P_Tgt.ColAlignment(0) = 1 : P_Tgt.ColAlignmentFixed(0) = 1
            End If
            If Val(P_Rt2) = 2 Then
                P_Tgt.TextMatrix(0, 0) = "WEEK"
                P_Tgt.ColWidth(0) = 1800 : P_Tgt.ColAlignment(0) = 1 : P_Tgt.ColAlignmentFixed(0) = 1
            End If
            If Val(P_Rt2) = 3 Then
                P_Tgt.TextMatrix(0, 0) = "MONTH"
                P_Tgt.ColWidth(0) = 1700 : P_Tgt.ColAlignment(0) = 1 : P_Tgt.ColAlignmentFixed(0) = 1
            End If
            ' Ordering by Invdate first keeps all lines of a day together before invoice, tax name
            ' and tax-plan order.
            S2A = S2A & " Order By Invdate,Linv,Invno,Taxper,Slno"
        ElseIf Val(P_Rt1) = 2 Then
            P_Tgt.Clear()
            P_Tgt.Rows = 2 : P_Tgt.Cols = 2
            If Val(P_Rt2) = 1 Then
                P_Tgt.TextMatrix(0, 0) = "INV NO"
                P_Tgt.ColWidth(0) = 2000 : P_Tgt.ColAlignment(0) = 1 : P_Tgt.ColAlignmentFixed(0) = 1
            End If
            If Val(P_Rt2) = 2 Then
                P_Tgt.TextMatrix(0, 0) = "WEEK/INV NO"
                P_Tgt.ColWidth(0) = 2000 : P_Tgt.ColAlignment(0) = 1 : P_Tgt.ColAlignmentFixed(0) = 1
            End If
            If Val(P_Rt2) = 3 Then
                P_Tgt.TextMatrix(0, 0) = "MONTH/INV NO"
                P_Tgt.ColWidth(0) = 2000 : P_Tgt.ColAlignment(0) = 1 : P_Tgt.ColAlignmentFixed(0) = 1
            End If
            P_Tgt.TextMatrix(0, 1) = "INV DATE"
            P_Tgt.ColWidth(1) = 1200 : P_Tgt.ColAlignment(1) = 1 : P_Tgt.ColAlignmentFixed(1) = 1
            ' P_Rt5 decides whether the series code groups invoices before or after the date. For
            ' example, with P_Rt5 = 1 all invoices of one series come together, ordered by date
            ' within it.
            If Val(P_Rt5) = 0 Then
                S2A = S2A & " Order By Type2,Invdate,SMonth,BSr,Linv,Invno,Taxper,Slno"
            Else
                S2A = S2A & " Order By Type2,BSr,Invdate,SMonth,Linv,Invno,Taxper,Slno"
            End If
        ElseIf Val(P_Rt1) = 3 Then
            ' In the party-wise layout, P_Rt4 = 2 uses two leading columns, party/invoice and
            ' date. Any other value uses three: party, city and TIN.
            If P_Rt4 = 2 Then
                P_Tgt.Clear()
                P_Tgt.Rows = 2 : P_Tgt.Cols = 2
                P_Tgt.TextMatrix(0, 0) = "PARTY NAME / INVNO"
                P_Tgt.ColWidth(0) = 3000 : P_Tgt.ColAlignment(0) = 1 : P_Tgt.ColAlignmentFixed(0) = 1
                P_Tgt.TextMatrix(0, 1) = "INV DATE"
                P_Tgt.ColWidth(1) = 1100 : P_Tgt.ColAlignment(1) = 1 : P_Tgt.ColAlignmentFixed(1) = 1
                ' A P_GBDM above 0 puts the date ahead of the party in the sort. A non-zero P_GPBS
                ' adds the series code BSr just before invoice length and number.
                If Val(P_GBDM) > 0 Then
                    If Val(P_GPBS) = 0 Then
                        S2A = S2A & " Order By Type2,Invdate,SMonth,Party,Linv,Invno,Taxper,Slno"
                    Else
                        S2A = S2A & " Order By Type2,Invdate,SMonth,Party,BSr,Linv,Invno,Taxper,Slno"
                    End If
                Else
                    If Val(P_GPBS) = 0 Then
                        S2A = S2A & " Order By Type2,Party,Invdate,SMonth,Linv,Invno,Taxper,Slno"
                    Else
                        S2A = S2A & " Order By Type2,Party,Invdate,SMonth,BSr,Linv,Invno,Taxper,Slno"
                    End If
                End If
            Else
                P_Tgt.Clear()
                P_Tgt.Rows = 2 : P_Tgt.Cols = 3
                P_Tgt.TextMatrix(0, 0) = "PARTY NAME"
                P_Tgt.ColWidth(0) = 3000 : P_Tgt.ColAlignment(0) = 1 : P_Tgt.ColAlignmentFixed(0) = 1
                P_Tgt.TextMatrix(0, 1) = "CITY"
                P_Tgt.ColWidth(1) = 1300 : P_Tgt.ColAlignment(1) = 1 : P_Tgt.ColAlignmentFixed(1) = 1
                P_Tgt.TextMatrix(0, 2) = "TIN NO"
                P_Tgt.ColWidth(2) = 1500 : P_Tgt.ColAlignment(2) = 1 : P_Tgt.ColAlignmentFixed(2) = 1
                If Val(P_GBDM) > 0 Then
                    If Val(P_GPBS) = 0 Then
                        ' For the three-column party layout grouped by date without series, lines
                        ' sort by month text and then by the party's bstno before date and party.
                        S2A = S2A & " Order By SMonth, bstno,Invdate,Party,Linv,Invno,Taxper,Slno"
                    Else
                        S2A = S2A & " Order By Invdate,SMonth,Party,BSr,Linv,Invno,Taxper,Slno"
                    End If
                Else
                    If Val(P_GPBS) = 0 Then
                        S2A = S2A & " Order By Party,Invdate,SMonth,Linv,Invno,Taxper,Slno"
                    Else
                        S2A = S2A & " Order By Party,Invdate,SMonth,BSr,Linv,Invno,Taxper,Slno"
                    End If
                End If
            End If
        End If
        ' TOTAL, DISC and FREE always follow the leading columns, and their indexes are handed
        ' back. For example, the three-column party layout gives TOTAL 3, DISC 4 and FREE 5.
        ' Alignment 7 is right-centre.
        k = P_Tgt.Cols
        P_Tgt.Cols = k + 1
        P_Tgt.TextMatrix(0, k) = "TOTAL"
        P_Tgt.ColWidth(k) = 1500
        P_Tgt.ColAlignment(k) = 7
        P_Tgt.ColAlignmentFixed(k) = 7
        P_TC = k
        k = P_Tgt.Cols
        P_Tgt.Cols = k + 1
        P_Tgt.TextMatrix(0, k) = "DISC"
        P_Tgt.ColWidth(k) = 1500
        P_Tgt.ColAlignment(k) = 7
        P_Tgt.ColAlignmentFixed(k) = 7
        P_DC = k
        k = P_Tgt.Cols
        P_Tgt.Cols = k + 1
        P_Tgt.TextMatrix(0, k) = "FREE"
        P_Tgt.ColWidth(k) = 1500
        P_Tgt.ColAlignment(k) = 7
        P_Tgt.ColAlignmentFixed(k) = 7
        P_FC = k
        ' P_Acr is the first column of the tax-account groups. It is the column right after FREE.
        P_Acr = k + 1
        rsT = Nothing : rsT = New ADODB.Recordset
        ' Each tax account adds a group of columns. The group has ON AMT, NET AMT and SALE AMT
        ' when their P_ClRt flags equal 1, then a column captioned with the account name, then one
        ' captioned P_OPTNAME+name. Every column in the group stores the account number in
        ' ColData, which lets lines be matched to columns by Accno. For example, two accounts with
        ' only P_ClRt1 set add six columns.
        rsT.Open(S3, adoConn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        While (Not (rsT.EOF))
            If P_ClRt1 = 1 Then
                k = P_Tgt.Cols
                P_Tgt.Cols = k + 1
                P_Tgt.TextMatrix(0, k) = "ON AMT"
                P_Tgt.ColWidth(k) = 1500
                P_Tgt.ColAlignment(k) = 7
                P_Tgt.ColAlignmentFixed(k) = 7
                P_Tgt.ColData(k) = rsT.Fields("Accno").Value
            End If
            If P_ClRt2 = 1 Then
                k = P_Tgt.Cols
                P_Tgt.Cols = k + 1
                P_Tgt.TextMatrix(0, k) = "NET AMT"
                P_Tgt.ColWidth(k) = 1500
                P_Tgt.ColAlignment(k) = 7
                P_Tgt.ColAlignmentFixed(k) = 7
                P_Tgt.ColData(k) = rsT.Fields("Accno").Value
            End If
            If P_ClRt3 = 1 Then
                k = P_Tgt.Cols
                P_Tgt.Cols = k + 1
                P_Tgt.TextMatrix(0, k) = "SALE AMT"
                P_Tgt.ColWidth(k) = 1500
                P_Tgt.ColAlignment(k) = 7
                P_Tgt.ColAlignmentFixed(k) = 7
                P_Tgt.ColData(k) = rsT.Fields("Accno").Value
            End If

            k = P_Tgt.Cols
            P_Tgt.Cols = k + 1
            P_Tgt.TextMatrix(0, k) = rsT.Fields("Accname").Value
            P_Tgt.ColWidth(k) = 1500
            P_Tgt.ColAlignment(k) = 7
            P_Tgt.ColAlignmentFixed(k) = 7
            P_Tgt.ColData(k) = rsT.Fields("Accno").Value
            k = P_Tgt.Cols
            P_Tgt.Cols = k + 1
            P_Tgt.TextMatrix(0, k) = P_OPTNAME & "+" & rsT.Fields("Accname").Value
            P_Tgt.ColWidth(k) = 2000
            P_Tgt.ColAlignment(k) = 7
            P_Tgt.ColAlignmentFixed(k) = 7
            P_Tgt.ColData(k) = rsT.Fields("Accno").Value
            rsT.MoveNext()
        End While
        If IsNothing(rsT) = False Then
            If rsT.State = ADODB.ObjectStateEnum.adStateOpen Then
                rsT.Close()
            End If
            rsT = Nothing
        End If

        ' P_Acr1 is the last account column. If the query returns no accounts, it equals P_Acr -
        ' 1, which is the FREE column.
        P_Acr1 = P_Tgt.Cols - 1
        k = P_Tgt.Cols
        P_Tgt.Cols = k + 1
        ' The trailing summary columns come after all account groups, so their indexes depend on
        ' how many accounts were found. Each index is handed back in one of P_LC1 to P_LC7.
        P_Tgt.TextMatrix(0, k) = "CASH DISC"
        P_Tgt.ColWidth(k) = 1500
        P_Tgt.ColAlignment(k) = 7
        P_Tgt.ColAlignmentFixed(k) = 7
        P_LC1 = k
        k = P_Tgt.Cols
        P_Tgt.Cols = k + 1
        P_Tgt.TextMatrix(0, k) = "FRIEGHT"
        P_Tgt.ColWidth(k) = 1500
        P_Tgt.ColAlignment(k) = 7
        P_Tgt.ColAlignmentFixed(k) = 7
        P_LC2 = k
        k = P_Tgt.Cols
        P_Tgt.Cols = k + 1
        P_Tgt.TextMatrix(0, k) = "OTHER ADJ"
        P_Tgt.ColWidth(k) = 1500
        P_Tgt.ColAlignment(k) = 7
        P_Tgt.ColAlignmentFixed(k) = 7
        P_LC2A = k
        k = P_Tgt.Cols
        P_Tgt.Cols = k + 1
        P_Tgt.TextMatrix(0, k) = "R OFF"
        P_Tgt.ColWidth(k) = 1000
        P_Tgt.ColAlignment(k) = 7
        P_Tgt.ColAlignmentFixed(k) = 7
        P_LC3 = k
        k = P_Tgt.Cols
        P_Tgt.Cols = k + 1
        P_Tgt.TextMatrix(0, k) = "GROSS"
        P_Tgt.ColWidth(k) = 1500
        P_Tgt.ColAlignment(k) = 7
        P_Tgt.ColAlignmentFixed(k) = 7
        P_LC4 = k
        k = P_Tgt.Cols
        P_Tgt.Cols = k + 1
        ' Both this caption and the one for P_LC7 start with the caller's P_OPTNAME text.
        P_Tgt.TextMatrix(0, k) = P_OPTNAME & "(T)"
        P_Tgt.ColWidth(k) = 1500
        P_Tgt.ColAlignment(k) = 7
        P_Tgt.ColAlignmentFixed(k) = 7
        P_LC5 = k
        k = P_Tgt.Cols
        P_Tgt.Cols = k + 1
        P_Tgt.TextMatrix(0, k) = "TAX(T)"
        P_Tgt.ColWidth(k) = 1500
        P_Tgt.ColAlignment(k) = 7
        P_Tgt.ColAlignmentFixed(k) = 7
        P_LC6 = k

        k = P_Tgt.Cols
        P_Tgt.Cols = k + 1
        P_Tgt.TextMatrix(0, k) = P_OPTNAME & " + TAX"
        P_Tgt.ColWidth(k) = 1700
        P_Tgt.ColAlignment(k) = 7
        P_Tgt.ColAlignmentFixed(k) = 7
        P_LC7 = k

        ' CGST, SGST, IGST and CESS are the last four columns, at P_LC7 + 1 to P_LC7 + 4. Their
        ' indexes are not handed back through any parameter.
        k = P_Tgt.Cols
        P_Tgt.Cols = k + 1 : P_Tgt.TextMatrix(0, k) = "CGST" : P_Tgt.ColWidth(k) = 1300 : P_Tgt.ColAlignment(k) = 7 : P_Tgt.ColAlignmentFixed(k) = 7
        k = P_Tgt.Cols
        P_Tgt.Cols = k + 1 : P_Tgt.TextMatrix(0, k) = "SGST" : P_Tgt.ColWidth(k) = 1300 : P_Tgt.ColAlignment(k) = 7 : P_Tgt.ColAlignmentFixed(k) = 7
        j = k
        k = P_Tgt.Cols
        P_Tgt.Cols = k + 1 : P_Tgt.TextMatrix(0, k) = "IGST" : P_Tgt.ColWidth(k) = 1300 : P_Tgt.ColAlignment(k) = 7 : P_Tgt.ColAlignmentFixed(k) = 7
        IgstCol = k
        k = P_Tgt.Cols
        P_Tgt.Cols = k + 1 : P_Tgt.TextMatrix(0, k) = "CESS" : P_Tgt.ColWidth(k) = 1300 : P_Tgt.ColAlignment(k) = 7 : P_Tgt.ColAlignmentFixed(k) = 7
        CessCol = k

        ' State 1 is adStateOpen. The connection is closed only when it actually opened.
        If adoConn.State = 1 Then
            adoConn.Close()
        End If
        ' The caller gets the assembled UNION query with its Order By. The grid now holds only
        ' header captions, widths, alignments and account numbers in ColData.
        Sk_PrepareSaleRegisterSql = S2A
    End Function
End Class
