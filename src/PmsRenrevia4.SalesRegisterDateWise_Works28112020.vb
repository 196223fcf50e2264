Imports Microsoft.VisualBasic.Compatibility
Imports VB = Microsoft.VisualBasic
Partial Public Class PmsRenrevia4

    Public Sub SalesRegisterDateWise_Works28112020(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal qtype As Integer, ByVal p_tprod As String, ByVal calon As Integer, ByVal ti As Object, ByVal h_cdt1 As Date, ByVal trtax As Boolean, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' A connection or report query that cannot open is raised to the caller; a failing step
        ' while the grid is filled (a NULL field, a missing parameter row) is skipped.
        On Error GoTo 0
        Dim mdb = New PmsErrorLog.clsPmsErrorLog
        Dim Mycon As New ADODB.Connection
        Mycon.Open(constring)
        Dim i As Integer
        Dim xx As Integer
        Dim aa1 As Integer
        Dim gr_ck As Integer
        Dim ck As Integer
        Dim lineno As Integer
        Dim xi As Integer
        Dim TI51 As Integer
        Dim pzsize As Integer
        Dim kk As Integer
        Dim ii As Integer
        Dim c As Integer
        Dim jj As Integer
        Dim lesspercalon As Integer
        Dim lcnt As Integer
        Dim p_cnt As Long
        Dim p_stkdt1 As String
        Dim p_stkdt2 As String
        Dim ttstr As String
        Dim mndt1 As String
        Dim ndt1 As String
        Dim vatcode1 As String
        Dim ctext As String
        Dim p_stkdtu As String
        Dim p_tstr As String
        Dim bcaseno As String
        Dim fstr As String
        Dim cdisp As String
        Dim p_stkdt0 As String
        Dim p_tstr0 As String
        Dim p_stkdti As String
        Dim vv1 As String
        Dim caseno1 As String
        Dim caseno As String
        Dim Tinvno As String
        Dim gst2 As Double
        Dim gst0 As Double
        Dim gst1 As Double
        Dim gst4 As Double
        Dim gst2amt As Double
        Dim gst0amt As Double
        Dim gst1amt As Double
        Dim gst4amt As Double
        Dim gst2tot As Double
        Dim gst0tot As Double
        Dim gst1tot As Double
        Dim tgross As Double
        Dim ctopcash As Double
        Dim pdis As Double
        Dim vatamt0 As Double
        Dim vatvalue1 As Double
        Dim baseamt As Double
        Dim vatsur2 As Double
        Dim aa As Double
        Dim nvatpo As Double
        Dim vatvalue2 As Double
        Dim lessperc As Double
        Dim vatsur1 As Double
        Dim mrnd1 As Double
        Dim froff0 As Double
        Dim ti0 As Double
        Dim normtot As Double
        Dim tcashdis0 As Double
        Dim netbill As Double
        Dim amtpc1 As Double
        Dim rsamt As Double
        Dim normamt As Double
        Dim vatamt2 As Double
        Dim aa11 As Double
        Dim itemrate As Double
        Dim avaltot2 As Double
        Dim tmprate As Double
        Dim vatvalue As Double
        Dim vatamt1 As Double
        Dim saleamt As Double
        Dim gtot As Double
        Dim rndoff As Double
        Dim froff As Double
        Dim tcashdis As Double
        Dim freeval As Double
        Dim amtpc As Double
        Dim mtot As Double
        Dim Gross_Amt As Double
        Dim svalue As Double
        Dim rndoff1 As Double
        Dim avaltot As Double
        Dim gtot1 As Double
        Dim pdis01 As Double
        Dim mfr1 As Double
        Dim mcashdis1 As Double
        Dim mtot1 As Double
        Dim Sgtot As Double
        Dim totdis2 As Double
        Dim vatsur As Double
        Dim freequn As Double
        Dim vatnetrate As Double
        Dim orgmrp As Double
        Dim rec1 As New ADODB.Recordset
        Dim rec2 As New ADODB.Recordset
        Dim rec5 As New ADODB.Recordset
        Dim rec6 As New ADODB.Recordset
        Dim rec7 As New ADODB.Recordset
        Dim rec8 As New ADODB.Recordset
        Dim rec9 As New ADODB.Recordset

        ' When letterformat is 0 the report form is shown on screen; any other value keeps it
        ' hidden, and the progress dialog further down is also skipped in that case.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, Drawing.FontStyle.Bold)
        myform.Text = "|| Accounts Sale Register Date Wise ||"
        If cdt1 = h_cdt1 Then
            myform.Label3.Text = "Sales Register Date Wise Accounts From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        Else
            myform.Label3.Text = "Sales Register Date Wise Accounts From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        End If
        ' The incoming dates are in MM/dd/yyyy form, the same form used inside the # delimiters of
        ' the Access-style queries below. These two lines rearrange them to dd/MM/yy; for example
        ' "04/01/2021" becomes "01/04/21".
        p_stkdt1 = Mid(p_Dt1, 4, 2) & "/" & Mid(p_Dt1, 1, 2) & "/" & Mid(p_Dt1, 9, 2)
        p_stkdt2 = Mid(p_Dt2, 4, 2) & "/" & Mid(p_Dt2, 1, 2) & "/" & Mid(p_Dt2, 9, 2)

        kk = 0
        ' pzsize is the length of the series prefix at the start of an invoice number. It stays 1
        ' if the parameter table has no billseriessize field, because that read is wrapped in On
        ' Error Resume Next.
        pzsize = 1
        p_stkdt0 = "select count(structurename) as mr from taxplanstructure"
        rec5 = Nothing
        rec5 = New ADODB.Recordset
        ' rec5 holds one row with the number of tax plan structures. It stays open until the end
        ' of the report, and a count above zero is what lets tax amounts flow into the GST
        ' columns.
        rec5.Open(p_stkdt0, Mycon, ADODB.CursorTypeEnum.adOpenStatic)

        p_stkdt0 = "select * from parameter"
        rec1 = Nothing
        rec1 = New ADODB.Recordset
        rec1.Open(p_stkdt0, Mycon, ADODB.CursorTypeEnum.adOpenStatic)
        On Error Resume Next
        pzsize = rec1.Fields("billseriessize").Value
        On Error GoTo 0
        If Not IsNothing(rec1) Then
            If rec1.State = 1 Then rec1.Close()
            rec1 = Nothing
        End If

        Dim discountper As Single
        Dim f1name As String
        f1name = ""
        Dim myobj1 As Object

        myobj1 = myform
        xx = 0
        p_tstr0 = "Series-:"
        lcnt = 0
        ' Builds the distinct tax account codes used by any sale or posted-or-not transfer-out
        ' detail line dated inside the range. The two halves are joined with UNION, so a code
        ' shared by both tables appears once.
        p_stkdti = "select distinct taxplan.account as acc_cd from (sale inner join saledetail on sale.invno=saledetail.invno) inner join taxplan on saledetail.taxper=taxplan.taxname " & _
                                    "where sale.invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "# " & _
                                    " Union select distinct taxplan.account as acc_cd from (transferout inner join transferoutdetail on transferout.invno=transferoutdetail.invno) inner join taxplan on transferoutdetail.taxper=taxplan.taxname " & _
                                    "where transferout.invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "# "

        rec9 = Nothing
        rec9 = New ADODB.Recordset
        rec9.Open(p_stkdti, Mycon, ADODB.CursorTypeEnum.adOpenStatic)
        ' From here on, a failing statement is skipped and execution goes on. The only exception
        ' is the main report query, which briefly raises errors again.
        On Error Resume Next
        vv1 = ""
        f1name = " "
        ' Account codes are comma-joined unquoted, for example 101,205, so they can be dropped
        ' straight into the numeric IN list used when trtax is set.
        Do While rec9.EOF <> True
            If vv1 = "" Then
                vv1 = rec9.Fields("acc_cd").Value
            Else
                vv1 = vv1 & "," & rec9.Fields("acc_cd").Value
            End If
            rec9.MoveNext()
        Loop
        ' No tax account used in the range means there are no sale or transfer lines to report, so
        ' the user is told and the sub ends before any grid work.
        If vv1 = "" Then
            MsgBox("No Transaction Exist")
            Mycon.Close()
            Exit Sub
        End If
        ' With trtax set, only tax accounts (accounttype 20) that actually occur in the range get
        ' columns. Otherwise every tax account gets a column, even one with all zeros.
        If trtax = True Then
            f1name = " and pcode in (" & vv1 & ") "
        End If
        p_stkdt0 = "select count(*) as qq from  party where accounttype=20 " & f1name & " "
        rec6 = Nothing
        rec6 = New ADODB.Recordset
        rec6.Open(p_stkdt0, Mycon, ADODB.CursorTypeEnum.adOpenStatic)

        ' cdisp first receives the number of tax account parties, n. It is then multiplied by 5,
        ' and that value sizes both the header array and the per-party arrays.
        cdisp = rec6.Fields("qq").Value

        If Not IsNothing(rec6) Then
            If rec6.State = 1 Then rec6.Close()
            rec6 = Nothing
        End If

        p_stkdt0 = "select count(*) as tt from  sale where (invdate between # " & p_Dt1 & " # and  # " & p_Dt2 & "#)"
        rec7 = Nothing
        rec7 = New ADODB.Recordset
        rec7.Open(p_stkdt0, Mycon, ADODB.CursorTypeEnum.adOpenStatic)
        cdisp = (cdisp) * 5

        ' Holds 6 leading headers, 5 per party and 8 trailing headers, filled from index 1 upward;
        ' 19 spare slots cover the fixed ones. For example, with n = 2, ii ends at 24, which
        ' becomes the column count.
        Dim name(cdisp + 16 + 3) As String

        ' rec6 fixes the party order by pcode. That order decides the column order, and lineno
        ' indexes each party's slot in every per-party array, starting at 1.
        p_stkdt0 = "select party.* from  party where accounttype=20 " & f1name & " order by pcode"
        rec6 = Nothing
        rec6 = New ADODB.Recordset
        rec6.Open(p_stkdt0, Mycon, ADODB.CursorTypeEnum.adOpenStatic)

        ' Header index k is shown in grid column k-1, so DATE lands in column 0 and FREE VAL in
        ' column 5.
        ii = 1
        name(ii) = "DATE"
        ii = ii + 1
        name(ii) = "STOCK TRS"
        ii = ii + 1
        name(ii) = "SALES"
        ii = ii + 1
        name(ii) = "DISC"
        ii = ii + 1
        name(ii) = "TOTAL"
        ii = ii + 1
        name(ii) = "FREE VAL"

        ' Each party gets five columns in this order: sale amount, net sale, the amount the tax
        ' was worked on, the tax itself headed by the party name, and a combined column.
        If rec6.RecordCount > 0 Then
            rec6.MoveFirst()
            Do While rec6.EOF <> True
                ii = ii + 1
                name(ii) = "SALE AMT"
                ii = ii + 1
                name(ii) = "NET SALE"
                ii = ii + 1
                name(ii) = "ON AMT"
                ii = ii + 1
                name(ii) = rec6.Fields("pname").Value
                ii = ii + 1
                ' calon picks what the fifth party column adds to the tax: 1 the line amounts, 2
                ' the amounts net of line discount, and any other value the taxable base. The
                ' accumulation at the per-party roll-up follows the same choice.
                If calon = 1 Then
                    name(ii) = "SALE AMT+" & rec6.Fields("pname").Value
                ElseIf calon = 2 Then
                    name(ii) = "NET SALE+" & rec6.Fields("pname").Value
                Else
                    name(ii) = "ON AMT +" & rec6.Fields("pname").Value
                End If
                rec6.MoveNext()
            Loop
        End If

        ' The trailing headers sit after the last party. With n parties, CASH DISC is column 6+5n
        ' and IGST is column 13+5n.
        ii = ii + 1
        name(ii) = "CASH DISC"
        ii = ii + 1
        name(ii) = "ADJ/FRT"
        ii = ii + 1
        name(ii) = "ROUND OFF"
        ii = ii + 1
        name(ii) = "GROSS"
        ii = ii + 1
        name(ii) = "BILLS INCLUDED"
        ii = ii + 1
        name(ii) = "CGST"
        ii = ii + 1
        name(ii) = "SGST"
        ii = ii + 1
        name(ii) = "IGST"

        ' These arrays are indexed by lineno from 1. p_twtax, p_twtax2, p_ttax and p_ssale hold
        ' one detail line's values. p_nstk, p_on, p_sstk, p_sale and p_ssale2 hold the current
        ' date's sums. The arrays ending in 1 and p_ttax2 hold the report totals.
        Dim ptax(cdisp) As String
        Dim p_twtax(cdisp) As Double
        Dim p_twtax2(cdisp) As Double
        Dim p_ssale(cdisp) As Double
        Dim p_ttax(cdisp) As Double
        Dim p_nstk2(cdisp) As Double
        Dim p_sale(cdisp) As Double
        Dim p_sstk(cdisp) As Double
        Dim p_nstk(cdisp) As Double
        Dim p_on(cdisp) As Double
        Dim p_ssale2(cdisp) As Double
        Dim p_sstk1(cdisp) As Double
        Dim p_ttax1(cdisp) As Double
        Dim p_nstk1(cdisp) As Double
        Dim p_ssale1(cdisp) As Double
        Dim p_ttax2(cdisp) As Double
        Dim p_twtax0(cdisp) As Double
        Dim p_twtax3(cdisp) As Double

        With myobj1
            ' Row 0 is the fixed header, and ii starts at 1 as the first data row. The grid begins
            ' with spare rows, and each finished date adds one more row.
            .MSHFlexGrid1.Rows = 4
            .MSHFlexGrid1.set_Cols(ii)
            .MSHFlexGrid1.Fixedrows = 1
            .MSHFlexGrid1.set_ColWidth(0, 1100)
            .MSHFlexGrid1.set_ColWidth(1, 1500)
            .MSHFlexGrid1.set_ColWidth(2, 1500)
            .MSHFlexGrid1.set_ColWidth(3, 1500)
            .MSHFlexGrid1.set_ColWidth(4, 1500)
            .MSHFlexGrid1.set_ColWidth(5, 1500)

            .MSHFlexGrid1.set_ColAlignment(0, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
            .MSHFlexGrid1.set_ColAlignment(1, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(1, 7)
            .MSHFlexGrid1.set_ColAlignment(2, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(2, 7)
            .MSHFlexGrid1.set_ColAlignment(3, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(3, 7)
            .MSHFlexGrid1.set_ColAlignment(4, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(4, 7)
            .MSHFlexGrid1.set_ColAlignment(5, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(5, 7)
            For c = 6 To ii - 1
                .MSHFlexGrid1.set_ColWidth(c, 1500)
                .MSHFlexGrid1.set_ColAlignment(c, 7)
                .MSHFlexGrid1.set_ColAlignmentFixed(c, 7)
            Next

            ' Column kk gets header name(kk+1), which fills every one of the ii columns from the
            ' array built above.
            For kk = 0 To ii - 1
                .MSHFlexGrid1.set_TextMatrix(0, kk, name(kk + 1))
            Next
            ' Cols-4 is the BILLS INCLUDED column. It holds a comma list of invoice numbers, so it
            ' is wider and left aligned, while the three GST columns after it stay right aligned.
            .MSHFlexGrid1.set_ColWidth(.MSHFlexGrid1.get_Cols() - 4, 1800)
            .MSHFlexGrid1.set_ColAlignment(.MSHFlexGrid1.get_Cols() - 4, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(.MSHFlexGrid1.get_Cols() - 4, 1)
            .MSHFlexGrid1.set_ColAlignment(.MSHFlexGrid1.get_Cols() - 3, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(.MSHFlexGrid1.get_Cols() - 3, 7)
            .MSHFlexGrid1.set_ColAlignment(.MSHFlexGrid1.get_Cols() - 2, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(.MSHFlexGrid1.get_Cols() - 2, 7)
            .MSHFlexGrid1.set_ColAlignment(.MSHFlexGrid1.get_Cols() - 1, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(.MSHFlexGrid1.get_Cols() - 1, 7)

            ' Besides the date-level sums, these running values feed the totals row: gtot1, Sgtot,
            ' tgross, normtot, tcashdis0, froff0, rndoff1, pdis01 and netbill.
            gst2 = 0
            gst0 = 0
            gst1 = 0
            gst4 = 0
            gst2amt = 0
            gst0amt = 0
            gst1amt = 0
            gst4amt = 0
            gst2tot = 0
            gst0tot = 0
            gst1tot = 0
            ctopcash = 0
            ii = 1
            kk = 0
            ttstr = ""
            gtot1 = 0
            Sgtot = 0
            tgross = 0
            mtot1 = 0
            mcashdis1 = 0
            mfr1 = 0
            normtot = 0
            tcashdis0 = 0
            tcashdis = 0
            froff0 = 0
            rndoff1 = 0
            pdis01 = 0
            ck = 0
            mrnd1 = 0
            netbill = 0

            If ti0 = 1 Then
                .MSHFlexGrid1.set_TextMatrix(1, 0, "Series-:" & p_tprod)
                .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                ii = ii + 1
            End If

            ' For a series-wise run, the chosen series are looked up. bcaseno is set only if one
            ' of them is a SALE series and caseno1 only if one is a TOUT series. An empty value
            ' later drops the series filter for that invoice type.
            If ti <> 1 Then
                fstr = "select billseries.SeriesName,billseries.SerialNo,billseries.billtype from billseries where SeriesName in (" & p_tprod & ") order by billseries.SeriesName"
                rec2 = Nothing
                rec2 = New ADODB.Recordset
                rec2.Open(fstr, Mycon, ADODB.CursorTypeEnum.adOpenStatic)
                If rec2.RecordCount > 0 Then
                    rec2.MoveFirst()
                    Do While rec2.EOF <> True
                        If IsDBNull(rec2.Fields("billtype").Value) = False Then
                            If rec2.Fields("billtype").Value = "SALE" Then
                                bcaseno = rec2.Fields("billtype").Value
                            ElseIf rec2.Fields("billtype").Value = "TOUT" Then
                                caseno1 = rec2.Fields("billtype").Value
                            End If
                        End If
                        rec2.MoveNext()
                    Loop
                End If
                If Not IsNothing(rec2) Then
                    If rec2.State = 1 Then rec2.Close()
                    rec2 = Nothing
                End If
            End If

            If Not IsNothing(rec7) Then
                If rec7.State = 1 Then rec7.Close()
                rec7 = Nothing
            End If

            ' qtype 1 merges sales with transfer-outs that are posted in accounts, 2 takes sales
            ' only, and 3 takes transfer-outs only. Any other value ends the sub with a message.
            ' The left joins also return invoices that have no detail line.
            If ti = 1 Then
                If qtype = 1 Then
                    p_stkdt0 = "select sale.invno,sale.invdate,sale.amount as amount,sale.gross as gross,sale.total as total,sale.prodwisediscount as prodwisediscount,sale.frieght as frieght,sale.roundedoff as roundedoff,sale.type,sale.cashdiscount as cashdiscount,sale.otheradj as otheradj,saledetail.amount as amt, " & _
                                "saledetail.discount as discount,saledetail.taxper as taxper,saledetail.quantity as quantity,saledetail.freequantity as freequantity,saledetail.rate as rate,saledetail.discountper as discountper,saledetail.OrgMrp as orgmrp,saledetail.mrp as mrp, saledetail.orgrate as orgrate from (sale left join saledetail on sale.invno=saledetail.invno) " & _
                                "where ((sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & " #))"
                    p_stkdtu = "select transferout.invno,transferout.invdate,transferout.amount as amount,transferout.gross as gross,transferout.total as total,transferout.prodwisediscount as prodwisediscount,transferout.frieght as frieght,transferout.roundedoff as roundedoff,transferout.type,transferout.cashdiscount as cashdiscount,transferout.otheradj as otheradj,transferoutdetail.amount as amt, " & _
                               "transferoutdetail.discount as discount,transferoutdetail.taxper as taxper,transferoutdetail.quantity as quantity,transferoutdetail.freequantity as freequantity,transferoutdetail.rate as rate,transferoutdetail.discountper as discountper,transferoutdetail.OrgMrp as orgmrp,transferoutdetail.mrp as mrp, transferoutdetail.orgrate as orgrate from (transferout left join transferoutdetail on transferout.invno=transferoutdetail.invno) " & _
                               "where (transferout.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & " # and transferout.postinginaccount=true )"
                    p_stkdt0 = p_stkdt0 & " UNION " & p_stkdtu & " order by invdate,sale.invno"
                ElseIf qtype = 2 Then
                    p_stkdt0 = "select sale.invno,sale.invdate,sale.amount as amount,sale.gross as gross,sale.total as total,sale.prodwisediscount as prodwisediscount,sale.frieght as frieght,sale.roundedoff as roundedoff,sale.type,sale.cashdiscount as cashdiscount,sale.otheradj as otheradj,saledetail.amount as amt, " & _
                                "saledetail.discount as discount,saledetail.taxper as taxper,saledetail.quantity as quantity,saledetail.freequantity as freequantity,saledetail.rate as rate,saledetail.discountper as discountper,saledetail.OrgMrp as orgmrp,saledetail.mrp as mrp,saledetail.orgrate as orgrate from (sale left join saledetail on sale.invno=saledetail.invno) " & _
                                "where ((sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & " #) )order by sale.invdate,sale.invno"
                ElseIf qtype = 3 Then
                    p_stkdt0 = "select transferout.invno,transferout.invdate,transferout.amount as amount,transferout.gross as gross,transferout.total as total,transferout.prodwisediscount as prodwisediscount,transferout.frieght as frieght,transferout.roundedoff as roundedoff,transferout.type,transferout.cashdiscount as cashdiscount,transferout.otheradj as otheradj,transferoutdetail.amount as amt, " & _
                               "transferoutdetail.discount as discount,transferoutdetail.taxper as taxper,transferoutdetail.quantity as quantity,transferoutdetail.freequantity as freequantity,transferoutdetail.rate as rate,transferoutdetail.discountper as discountper,transferoutdetail.OrgMrp as orgmrp,transferoutdetail.mrp as mrp ,transferoutdetail.orgrate as orgrate from (transferout left join transferoutdetail on transferout.invno=transferoutdetail.invno) " & _
                               "where (transferout.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & " # and transferout.postinginaccount=true )order by transferout.invdate, transferout.invno"
                Else
                    MsgBox("No Selection... !!!")
                    Mycon.Close()
                    Exit Sub
                End If
            Else
                ' The series filter compares the first pzsize-1 characters of each invoice number
                ' with the quoted names in p_tprod. For example, with pzsize 3, invoice "AB123" is
                ' kept when p_tprod contains 'AB'.
                If qtype = 1 Then
                    p_stkdt0 = "select sale.invno,sale.invdate,sale.amount as amount,sale.gross as gross,sale.total as total,sale.prodwisediscount as prodwisediscount,sale.frieght as frieght,sale.roundedoff as roundedoff,sale.type,sale.cashdiscount as cashdiscount,sale.otheradj as otheradj,saledetail.amount as amt, " & _
                               "saledetail.discount as discount,saledetail.taxper as taxper,saledetail.quantity as quantity,saledetail.freequantity as freequantity,saledetail.rate as rate,saledetail.discountper as discountper,saledetail.OrgMrp as orgmrp,saledetail.mrp as mrp , saledetail.orgrate as orgrate from (sale left join saledetail on sale.invno=saledetail.invno) " & _
                               "where ((sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & " #) and (mid(sale.invno,1," & LTrim(RTrim(Str(pzsize - 1))) & ") in (" & p_tprod & ")))"
                    p_stkdtu = "select transferout.invno,transferout.invdate,transferout.amount as amount,transferout.gross as gross,transferout.total as total,transferout.prodwisediscount as prodwisediscount,transferout.frieght as frieght,transferout.roundedoff as roundedoff,transferout.type,transferout.cashdiscount as cashdiscount,transferout.otheradj as otheradj,transferoutdetail.amount as amt, " & _
                               "transferoutdetail.discount as discount,transferoutdetail.taxper as taxper,transferoutdetail.quantity as quantity,transferoutdetail.freequantity as freequantity,transferoutdetail.rate as rate,transferoutdetail.discountper as discountper,transferoutdetail.OrgMrp as orgmrp,transferoutdetail.mrp as mrp , transferoutdetail.orgrate as orgrate from (transferout left join transferoutdetail on transferout.invno=transferoutdetail.invno) " & _
                               "where (transferout.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & " # and transferout.postinginaccount=true and (mid(transferout.invno,1," & LTrim(RTrim(Str(pzsize - 1))) & ") in (" & p_tprod & ")))"
                    p_stkdt0 = p_stkdt0 & " UNION " & p_stkdtu & " order by invdate,sale.invno"
                ElseIf qtype = 2 Then
                    ' If none of the chosen series is a SALE series, the sale query runs without a
                    ' series filter rather than returning nothing.
                    If bcaseno = "" Then
                        p_stkdt0 = "select sale.invno,sale.invdate,sale.amount as amount,sale.gross as gross,sale.total as total,sale.prodwisediscount as prodwisediscount,sale.frieght as frieght,sale.roundedoff as roundedoff,sale.type,sale.cashdiscount as cashdiscount,sale.otheradj as otheradj,saledetail.amount as amt, " & _
                                   "saledetail.discount as discount,saledetail.taxper as taxper,saledetail.quantity as quantity,saledetail.freequantity as freequantity,saledetail.rate as rate,saledetail.discountper as discountper,saledetail.OrgMrp as orgmrp,saledetail.mrp as mrp , saledetail.orgrate as orgrate from (sale left join saledetail on sale.invno=saledetail.invno) " & _
                                   "where ((sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & " #) )order by sale.invdate,sale.invno"
                    Else
                        p_stkdt0 = "select sale.invno,sale.invdate,sale.amount as amount,sale.gross as gross,sale.total as total,sale.prodwisediscount as prodwisediscount,sale.frieght as frieght,sale.roundedoff as roundedoff,sale.type,sale.cashdiscount as cashdiscount,sale.otheradj as otheradj,saledetail.amount as amt, " & _
                                   "saledetail.discount as discount,saledetail.taxper as taxper,saledetail.quantity as quantity,saledetail.freequantity as freequantity,saledetail.rate as rate,saledetail.discountper as discountper,saledetail.OrgMrp as orgmrp,saledetail.mrp as mrp , saledetail.orgrate as orgrate from (sale left join saledetail on sale.invno=saledetail.invno) " & _
                                   "where ((sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & " #) and (mid(sale.invno,1," & LTrim(RTrim(Str(pzsize - 1))) & ") in (" & p_tprod & ")))order by sale.invdate,sale.invno"
                    End If
                ElseIf qtype = 3 Then
                    If caseno1 = "" Then
                        p_stkdt0 = "select transferout.invno,transferout.invdate,transferout.amount as amount,transferout.gross as gross,transferout.total as total,transferout.prodwisediscount as prodwisediscount,transferout.frieght as frieght,transferout.roundedoff as roundedoff,transferout.type,transferout.cashdiscount as cashdiscount,transferout.otheradj as otheradj,transferoutdetail.amount as amt, " & _
                                   "transferoutdetail.discount as discount,transferoutdetail.taxper as taxper,transferoutdetail.quantity as quantity,transferoutdetail.freequantity as freequantity,transferoutdetail.rate as rate,transferoutdetail.discountper as discountper,transferoutdetail.OrgMrp as orgmrp,transferoutdetail.mrp as mrp , transferoutdetail.orgrate as orgrate from (transferout left join transferoutdetail on transferout.invno=transferoutdetail.invno) " & _
                                   "where (transferout.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & " # and transferout.postinginaccount=true )order by transferout.invdate, transferout.invno"
                    Else
                        p_stkdt0 = "select transferout.invno,transferout.invdate,transferout.amount as amount,transferout.gross as gross,transferout.total as total,transferout.prodwisediscount as prodwisediscount,transferout.frieght as frieght,transferout.roundedoff as roundedoff,transferout.type,transferout.cashdiscount as cashdiscount,transferout.otheradj as otheradj,transferoutdetail.amount as amt, " & _
                                   "transferoutdetail.discount as discount,transferoutdetail.taxper as taxper,transferoutdetail.quantity as quantity,transferoutdetail.freequantity as freequantity,transferoutdetail.rate as rate,transferoutdetail.discountper as discountper,transferoutdetail.OrgMrp as orgmrp,transferoutdetail.mrp as mrp , transferoutdetail.orgrate as orgrate from (transferout left join transferoutdetail on transferout.invno=transferoutdetail.invno) " & _
                                   "where (transferout.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & " # and transferout.postinginaccount=true and (mid(transferout.invno,1," & LTrim(RTrim(Str(pzsize - 1))) & ") in (" & p_tprod & ")))order by transferout.invdate, transferout.invno"
                    End If
                Else
                    MsgBox("No Selection !!!!")
                    Mycon.Close()
                    Exit Sub
                End If
            End If
            rec7 = Nothing
            rec7 = New ADODB.Recordset
            ' Errors are raised for the main query only, so a malformed date or series list stops
            ' the report instead of producing an empty grid.
            On Error GoTo 0
            rec7.Open(p_stkdt0, Mycon, ADODB.CursorTypeEnum.adOpenStatic)
            On Error Resume Next
            lineno = 1
            ' Clears the per-line slots for each party before the first record. Slot numbers
            ' follow rec6 order.
            If rec6.RecordCount > 0 Then
                rec6.MoveFirst()
                Do While rec6.EOF <> True
                    ptax(lineno) = rec6.Fields("pname").Value
                    p_twtax(lineno) = 0
                    p_twtax2(lineno) = 0
                    p_ssale(lineno) = 0
                    p_ttax(lineno) = 0
                    p_nstk2(lineno) = 0
                    lineno = lineno + 1
                    rec6.MoveNext()
                Loop
            End If
            p_cnt = rec7.RecordCount
            If rec7.RecordCount > 0 Then
                rec7.MoveFirst()
                Do While rec7.EOF <> True
                    ' The progress window opens on the first record. On every later record,
                    ' pmsProcessStatus is checked, and a True result closes the connection and
                    ' ends the sub with the grid partly filled.
                    If letterformat = 0 Then
                        xi = rec7.AbsolutePosition
                        p_tstr = "Date Wise Sales Register From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                        If Val(xi) = 1 Then
                            gr_ck = pmsSetProcess("Please Wait !!! Preparing Report.....", p_tstr)
                        Else
                            If pmsProcessStatus(gr_ck, "") = True Then Mycon.Close() : Exit Sub
                        End If
                    End If

                    ' The per-line tax slots are cleared for every detail row, so each row's tax
                    ' is added to its party once.
                    lineno = 1
                    If rec6.RecordCount > 0 Then
                        rec6.MoveFirst()
                        Do While rec6.EOF <> True
                            ptax(lineno) = rec6.Fields("pname").Value
                            p_twtax(lineno) = 0
                            p_twtax2(lineno) = 0
                            p_ttax(lineno) = 0
                            p_ssale(lineno) = 0
                            lineno = lineno + 1
                            rec6.MoveNext()
                        Loop
                    End If
                    ctext = rec7.Fields("invno").Value

                    ' Rows arrive ordered by date and then invoice number, so detail rows of one
                    ' invoice are adjacent. Invoice-level amounts are added only on the first row
                    ' of each invoice, and that invoice number is added to the list for the date.
                    If ctext <> caseno Then
                        Tinvno = Tinvno & ctext & ", "
                        ' Header amounts are split by document type: SALE totals go to the SALES
                        ' column and TOUT totals to the STOCK TRS column. The TOTAL column gets
                        ' total minus the product-wise discount for both types.
                        If rec7.Fields("type").Value = "SALE" Then
                            svalue = svalue + Format(rec7.Fields("total").Value, "########0.00")
                            Sgtot = Sgtot + Format(rec7.Fields("total").Value, "########0.00")
                        ElseIf rec7.Fields("type").Value = "TOUT" Then
                            mtot = mtot + Format(rec7.Fields("total").Value, "########0.00")
                            tgross = tgross + Format(rec7.Fields("total").Value, "########0.00")
                        End If
                        pdis = pdis + Format(rec7.Fields("prodwisediscount").Value, "########0.00")
                        totdis2 = totdis2 + Format(rec7.Fields("total").Value - rec7.Fields("prodwisediscount").Value, "########0.00")
                        normtot = normtot + Format(rec7.Fields("total").Value - rec7.Fields("prodwisediscount").Value, "########0.00")
                        pdis01 = pdis01 + Format(rec7.Fields("prodwisediscount").Value, "########0.00")
                    End If

                    c = 5
                    ' Line values are read one by one. freequn receives the quantity and vatsur
                    ' the free quantity. A NULL field, such as on an invoice with no detail, makes
                    ' the assignment fail, so the earlier value is kept.
                    saleamt = rec7.Fields("amt").Value
                    vatvalue = rec7.Fields("discount").Value
                    vatamt1 = 0
                    vatcode1 = rec7.Fields("taxper").Value
                    freequn = rec7.Fields("quantity").Value
                    vatsur = rec7.Fields("freequantity").Value
                    vatnetrate = rec7.Fields("rate").Value
                    discountper = rec7.Fields("discountper").Value
                    tmprate = 0
                    tmprate = rec7.Fields("orgmrp").Value
                    ' A nonzero orgmrp is preferred; otherwise the line's mrp is used as the MRP
                    ' for tax plans that work from MRP.
                    If tmprate <> 0 Then
                        orgmrp = rec7.Fields("orgmrp").Value
                    Else
                        orgmrp = rec7.Fields("mrp").Value
                    End If
                    ' Fetches the tax plan rows for this line's tax name, each linked to its
                    ' account party and that party's GST type, in the plan's orderby sequence. The
                    ' order matters because later rows can tax earlier taxes.
                    p_stkdt0 = "select distinct taxplan.*,party.pname , taxplanstructure.GSTTYPE from (taxplan inner join party on taxplan.account=party.pcode) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where taxname ='" & Replace(LTrim(RTrim(vatcode1)), "'", "''") & "' order by orderby"
                    rec8 = Nothing
                    rec8 = New ADODB.Recordset
                    rec8.Open(p_stkdt0, Mycon, ADODB.CursorTypeEnum.adOpenStatic)
                    ' vatnetrate is replaced by the value RG_GetSaleRate returns from the line's
                    ' orgrate, its rate and the tax rows. That rate both prices free goods and
                    ' serves as the base for rate-based tax.
                    vatnetrate = RG_GetSaleRate(rec7.Fields("orgrate").Value, rec7.Fields("rate").Value, rec8)
                    ' The free-goods value is the free quantity times that rate. For example, 3
                    ' free units at 40 add 120 to the FREE VAL column for the date.
                    freeval = freeval + vatsur * vatnetrate
                    If rec8.RecordCount > 0 Then
                        rec8.MoveFirst()
                    End If

                    ' These values are reset for each detail line, so compounding through aa11,
                    ' vatamt0 and vatamt1 happens only across the tax rows of one line.
                    avaltot = 0
                    avaltot2 = 0
                    itemrate = 0
                    Gross_Amt = 0
                    aa11 = 0
                    vatamt1 = 0
                    vatamt2 = 0
                    aa = 0
                    vatamt0 = 0
                    rsamt = 0
                    ' Each tax row computes one tax amount, aa11, for its account party. Before
                    ' aa11 is cleared for the new amount, it still holds the previous row's tax,
                    ' and that lets a row include the earlier tax in its own base.
                    Do While rec8.EOF <> True
                        aa = aa + aa11
                        vatsur2 = rec8.Fields("taxsur").Value
                        nvatpo = rec8.Fields("afterbefore").Value
                        aa1 = rec8.Fields("taxonrate").Value
                        vatvalue2 = rec8.Fields("taxonfree").Value
                        lesspercalon = rec8.Fields("calculateon").Value
                        lessperc = rec8.Fields("lessperonamt").Value
                        ' taxonrate 1 bases the tax on rate times quantity, plus free quantity
                        ' when taxonfree is set, and works out the discount from discountper. For
                        ' example, rate 50, quantity 2 and 10 percent give a base of 100 and a
                        ' discount of 10.
                        If aa1 = 1 Then
                            If vatvalue2 = 0 Then
                                vatamt2 = vatnetrate * freequn
                                amtpc = vatnetrate * freequn
                            Else
                                vatamt2 = vatnetrate * (freequn + vatsur)
                                amtpc = vatnetrate * (freequn + vatsur)
                            End If
                            If vatvalue1 > 0 Then
                                vatvalue = vatvalue1
                            Else
                                vatvalue = Format((amtpc * discountper / 100), "#########0.00")
                            End If
                        ElseIf aa1 = 2 Then
                            If vatvalue2 = 0 Then
                                vatamt2 = orgmrp * freequn
                            Else
                                vatamt2 = orgmrp * (freequn + vatsur)
                            End If
                            vatvalue = 0
                        ElseIf aa1 = 3 Then
                            If vatvalue2 = 0 Then
                                vatamt2 = (100 / (100 + Val(rec8.Fields("percent").Value))) * orgmrp * freequn
                            Else
                                vatamt2 = (100 / (100 + Val(rec8.Fields("percent").Value))) * orgmrp * (freequn + vatsur)
                            End If
                            vatvalue = 0
                        End If

                        ' Unless calculateon is 2, the previous tax row's amount is added to the
                        ' base, so the tax is charged on the earlier tax as well.
                        If lesspercalon = 2 Then
                            vatamt2 = vatamt2
                        Else
                            vatamt2 = vatamt2 + aa11
                        End If

                        ' lessperonamt cuts the base by a percentage. For example, 100 with 30
                        ' percent becomes 70 before the tax is applied.
                        If lessperc <> 0 Then
                            vatamt2 = vatamt2 - (vatamt2 * lessperc / 100)
                        End If
                        If amtpc1 <> 0 Then
                            vatamt2 = vatamt2 + (amtpc1 * freequn)
                        End If
                        If normamt > 0 Then
                            vatvalue = vatvalue - (vatvalue * normamt / 100)
                        End If
                        aa11 = 0
                        baseamt = vatamt2
                        Gross_Amt = baseamt
                        ' afterbefore 1 charges tax on the base after the line discount. Taking
                        ' the earlier example at 5 percent, (100 - 10) × 5 / 100 = 4.5 tax on a
                        ' taxable value of 90. Otherwise, tax is charged on the full base and the
                        ' discount is ignored.
                        If Val(rec8.Fields("percent").Value) >= 0 Then
                            ' taxsur 2 makes the row a tax on tax. Its base becomes either the
                            ' first tax of the line (vatamt0) or the running tax total (vatamt1),
                            ' picked by calculateon.
                            If rec8.Fields("taxsur").Value = 2 Then
                                If lesspercalon = 2 Then
                                    Gross_Amt = vatamt0
                                Else
                                    Gross_Amt = vatamt1
                                End If
                            End If

                            If rec8.Fields("afterbefore").Value = 1 Then
                                ' taxsur 3 rows take their amount out of baseamt instead of adding
                                ' a tax. They leave aa11 at zero, so the matching party's tax
                                ' column gets nothing for them.
                                If rec8.Fields("taxsur").Value = 3 Then
                                    rsamt = vatamt1 - rsamt + (((Gross_Amt - vatvalue) * rec8.Fields("percent").Value) / 100)
                                    vatsur1 = vatsur1 + (((Gross_Amt - vatvalue) * rec8.Fields("percent").Value) / 100)
                                    baseamt = baseamt - (((Gross_Amt - vatvalue) * rec8.Fields("percent").Value) / 100)
                                Else
                                    vatamt1 = vatamt1 - rsamt + (((Gross_Amt - vatvalue) * rec8.Fields("percent").Value) / 100)
                                    aa11 = aa11 + (((Gross_Amt - vatvalue) * rec8.Fields("percent").Value) / 100)
                                    baseamt = baseamt + (((Gross_Amt - vatvalue) * rec8.Fields("percent").Value) / 100)
                                    avaltot = Gross_Amt - vatvalue
                                End If
                            ElseIf rec8.Fields("taxsur").Value = 3 Then
                                rsamt = vatamt1 - rsamt + (((Gross_Amt - vatvalue) * rec8.Fields("percent").Value) / 100)
                                vatsur1 = vatsur1 + (((Gross_Amt - vatvalue) * rec8.Fields("percent").Value) / 100)
                                baseamt = baseamt - (((Gross_Amt - vatvalue) * rec8.Fields("percent").Value) / 100)
                            Else
                                vatamt1 = vatamt1 - rsamt + (((Gross_Amt * rec8.Fields("percent").Value) / 100))
                                aa11 = aa11 + (((Gross_Amt * rec8.Fields("percent").Value) / 100))
                                baseamt = baseamt + (((Gross_Amt * rec8.Fields("percent").Value) / 100))
                                avaltot = Gross_Amt
                            End If

                            ' vatamt0 keeps the first nonzero tax of the line, which taxsur-2 rows
                            ' with calculateon 2 later use as their base.
                            If vatamt0 = 0 Then
                                vatamt0 = aa11
                            End If

                            If rec8.Fields("taxsur").Value = 1 Then
                                Gross_Amt = baseamt
                            ElseIf rec8.Fields("taxsur").Value = 3 Then
                                Gross_Amt = baseamt
                            End If

                            ' Finds the column slot of the tax row's party by walking rec6 in
                            ' column order. lineno ends one past the last party, which the roll-up
                            ' loop below depends on.
                            TI51 = 0
                            lineno = 1
                            If rec6.RecordCount > 0 Then
                                rec6.MoveFirst()
                            End If
                            Do While rec6.EOF <> True
                                If rec8.Fields("pname").Value = rec6.Fields("pname").Value Then
                                    ' Tax reaches the GST columns only when tax plan structures
                                    ' exist and the party's GSTTYPE is not NULL. Type 2 is shown
                                    ' under CGST, 0 under SGST and 1 under IGST. Type 4 is summed
                                    ' into gst4 and gst4amt only.
                                    If rec5.Fields("mr").Value > 0 Then
                                        If IsDBNull(rec8.Fields("GSTTYPE").Value) = False Then
                                            If Val(rec8.Fields("GSTTYPE").Value) = 0 Then
                                                gst0 = Val(gst0) + CDbl(Format(Val(aa11), "########0.00"))
                                                gst0amt = Val(gst0amt) + CDbl(Format(Val(aa11), "########0.00"))
                                            ElseIf Val(rec8.Fields("GSTTYPE").Value) = 1 Then
                                                gst1 = Val(gst1) + CDbl(Format(Val(aa11), "########0.00"))
                                                gst1amt = Val(gst1amt) + CDbl(Format(Val(aa11), "########0.00"))
                                            ElseIf Val(rec8.Fields("GSTTYPE").Value) = 2 Then
                                                gst2 = Val(gst2) + CDbl(Format(Val(aa11), "########0.00"))
                                                gst2amt = Val(gst2amt) + CDbl(Format(Val(aa11), "########0.00"))
                                            ElseIf Val(rec8.Fields("GSTTYPE").Value) = 4 Then
                                                gst4 = Val(gst4) + CDbl(Format(Val(aa11), "########0.00"))
                                                gst4amt = Val(gst4amt) + CDbl(Format(Val(aa11), "########0.00"))
                                            End If
                                        End If
                                    End If

                                    ' For the matched party, this adds the tax, the line amount
                                    ' net of discount, the gross line amount and the taxable base.
                                    ' Each value is rounded to two decimals before it is added.
                                    p_twtax(lineno) = p_twtax(lineno) + Format(aa11, "########0.00")
                                    p_ttax(lineno) = p_ttax(lineno) + Format(rec7.Fields("amt").Value - rec7.Fields("discount").Value, "##########0.00")
                                    p_ssale(lineno) = p_ssale(lineno) + Format(rec7.Fields("amt").Value, "########0.00")
                                    p_twtax2(lineno) = p_twtax2(lineno) + Format(avaltot, "########0.00")
                                End If
                                lineno = lineno + 1
                                rec6.MoveNext()
                            Loop
                        End If
                        rec8.MoveNext()
                    Loop
                    If Not IsNothing(rec8) Then
                        If rec8.State = 1 Then rec8.Close()
                        rec8 = Nothing
                    End If
                    If rec6.RecordCount > 0 Then
                        rec6.MoveFirst()
                    End If
                    c = 5
                    jj = 1
                    ' Rolls the line's per-party values into the date sums. The loop runs to
                    ' lineno, one slot past the last party, and that extra slot stays zero.
                    For i = jj To lineno
                        If p_twtax(i) > 0 Or p_twtax2(i) > 0 Then
                            p_twtax0(i) = p_twtax0(i) + Format(p_twtax(i), "########0.00")
                            p_twtax3(i) = p_twtax3(i) + Format(p_twtax2(i), "########0.00")
                        Else

                        End If
                        p_sale(i) = CDbl(Format(p_sale(i), "###########0.00")) + CDbl(Format(p_twtax(i), "########0.00"))
                        p_sstk(i) = CDbl(Format(p_sstk(i), "###########0.00")) + CDbl(Format(p_twtax2(i), "########0.00"))
                        p_nstk(i) = CDbl(Format(p_nstk(i), "############0.00")) + Format(p_ssale(i), "########0.00")
                        p_on(i) = CDbl(Format(p_on(i), "###########0.00")) + Format(p_ttax(i), "########0.00")
                        ' Example with calon 1: a line amount of 100 and tax of 4.5 add 104.5 to
                        ' the fifth column of that party.
                        If calon = 1 Then
                            p_nstk2(i) = p_nstk2(i) + CDbl(Format(p_ssale(i), "########0.00")) + CDbl(Format(p_twtax(i), "########0.00"))
                            p_ssale2(i) = p_ssale2(i) + CDbl(Format(p_ssale(i), "########0.00")) + CDbl(Format(p_twtax(i), "########0.00"))
                        ElseIf calon = 2 Then
                            p_nstk2(i) = p_nstk2(i) + CDbl(Format(p_ttax(i), "########0.00")) + CDbl(Format(p_twtax(i), "########0.00"))
                            p_ssale2(i) = p_ssale2(i) + CDbl(Format(p_ttax(i), "########0.00")) + CDbl(Format(p_twtax(i), "########0.00"))
                        Else
                            p_nstk2(i) = p_nstk2(i) + CDbl(Format(p_twtax2(i), "########0.00")) + CDbl(Format(p_twtax(i), "########0.00"))
                            p_ssale2(i) = p_ssale2(i) + CDbl(Format(p_twtax2(i), "########0.00")) + CDbl(Format(p_twtax(i), "########0.00"))
                        End If
                        jj = jj + 5
                    Next
                    jj = jj - 5

                    ' Cash discount, freight plus other adjustment, rounding and gross are
                    ' invoice-level values, so they are summed only on the invoice's first detail
                    ' row.
                    If ctext <> caseno Then
                        tcashdis = tcashdis + Format(rec7.Fields("cashdiscount").Value, "########0.00")
                        jj = jj + 1
                        tcashdis0 = tcashdis0 + Format(rec7.Fields("cashdiscount").Value, "########0.00")
                        froff = froff + Format(rec7.Fields("frieght").Value + rec7.Fields("otheradj").Value, "########0.00")
                        jj = jj + 1
                        froff0 = froff0 + Format(rec7.Fields("frieght").Value + rec7.Fields("otheradj").Value, "########0.00")
                        gtot = gtot + Format(rec7.Fields("gross").Value, "########0.00")
                        jj = jj + 1
                        rndoff1 = rndoff1 + Format(rec7.Fields("roundedoff").Value, "########0.00")
                        rndoff = rndoff + Format(rec7.Fields("roundedoff").Value, "########0.00")
                        jj = jj + 1
                        gtot1 = gtot1 + Format(rec7.Fields("gross").Value, "########0.00")
                    Else
                        jj = jj + 4
                    End If
                    ' caseno and mndt1 take this row's invoice number and date before the cursor
                    ' moves. The next row uses caseno to tell a repeated invoice from a new one.
                    caseno = rec7.Fields("invno").Value
                    mndt1 = rec7.Fields("invdate").Value
                    .MSHFlexGrid1.set_TextMatrix(ii, 0, Format(rec7.Fields("invdate").Value, "dd/MM/yy"))
                    rec7.MoveNext()

                    ' The next row's date is read ahead. After the last row, this read fails under
                    ' On Error Resume Next, so ndt1 keeps its earlier value and the last date's
                    ' totals are written by the block after the loop.
                    ndt1 = rec7.Fields("invdate").Value
                    If mndt1 <> ndt1 Then
                        ' A date change ends the current grid row. The first six columns get the
                        ' document totals, the discount, the net total and the free-goods value,
                        ' which is also carried into netbill.
                        .MSHFlexGrid1.set_TextMatrix(ii, 1, Format(mtot, "########0.00"))
                        .MSHFlexGrid1.set_TextMatrix(ii, 2, Format(svalue, "########0.00"))
                        .MSHFlexGrid1.set_TextMatrix(ii, 3, Format(pdis, "########0.00"))
                        .MSHFlexGrid1.set_TextMatrix(ii, 4, Format(totdis2, "########0.00"))
                        .MSHFlexGrid1.set_TextMatrix(ii, 5, Format(freeval, "########0.00"))

                        netbill = netbill + freeval
                        freeval = 0

                        ' Party k's five values go to columns 6+5(k-1) through 10+5(k-1) and are
                        ' added to the report totals. The extra slot past the last party writes
                        ' zeros into the trailing columns, which are overwritten just after.
                        c = 5
                        jj = 1
                        For i = jj To lineno
                            .MSHFlexGrid1.set_TextMatrix(ii, c + jj, Format(p_nstk(i), "########0.00"))
                            .MSHFlexGrid1.set_TextMatrix(ii, c + jj + 1, Format(p_on(i), "########0.00"))
                            .MSHFlexGrid1.set_TextMatrix(ii, c + jj + 2, Format(p_sstk(i), "########0.00"))
                            .MSHFlexGrid1.set_TextMatrix(ii, c + jj + 3, Format(p_sale(i), "########0.00"))
                            .MSHFlexGrid1.set_TextMatrix(ii, c + jj + 4, Format(Val(p_ssale2(i)), "########0.00"))
                            p_nstk1(i) = p_nstk1(i) + CDbl(Format(p_nstk(i), "########0.00"))
                            p_ssale1(i) = p_ssale1(i) + CDbl(Format(p_on(i), "########0.00"))
                            p_ttax1(i) = p_ttax1(i) + CDbl(Format(p_sstk(i), "########0.00"))
                            p_sstk1(i) = p_sstk1(i) + CDbl(Format(p_sale(i), "########0.00"))
                            p_ttax2(i) = p_ttax2(i) + CDbl(Format(p_ssale2(i), "########0.00"))
                            jj = jj + 5
                        Next

                        ' rec6 is already positioned at its first row, so this loop clears every
                        ' party's line and date sums for the next date.
                        lineno = 1
                        Do While rec6.EOF <> True
                            ptax(lineno) = rec6.Fields("pname").Value
                            p_twtax(lineno) = 0
                            p_twtax2(lineno) = 0
                            p_ssale(lineno) = 0
                            p_ttax(lineno) = 0
                            p_nstk2(lineno) = 0
                            p_nstk(lineno) = 0
                            p_on(lineno) = 0
                            p_sstk(lineno) = 0
                            p_sale(lineno) = 0
                            p_ssale2(lineno) = 0
                            lineno = lineno + 1
                            rec6.MoveNext()
                        Loop
                        ' jj is moved back to 1+5n, so c+jj is the CASH DISC column. The next five
                        ' writes fill CASH DISC through BILLS INCLUDED in header order.
                        jj = jj - 5
                        .MSHFlexGrid1.set_TextMatrix(ii, c + jj, Format(tcashdis, "########0.00"))
                        jj = jj + 1
                        .MSHFlexGrid1.set_TextMatrix(ii, c + jj, Format(froff, "########0.00"))
                        jj = jj + 1
                        .MSHFlexGrid1.set_TextMatrix(ii, c + jj, Format(rndoff, "########0.00"))
                        jj = jj + 1
                        .MSHFlexGrid1.set_TextMatrix(ii, c + jj, Format(gtot, "########0.00"))
                        jj = jj + 1
                        .MSHFlexGrid1.set_TextMatrix(ii, c + jj, Tinvno)
                        jj = jj + 1
                        ' The three GST values go to the CGST, SGST and IGST columns in that order
                        ' and are added to the report totals. They are then cleared, because the
                        ' GST sums cover one date each.
                        .MSHFlexGrid1.set_TextMatrix(ii, jj + c, Format(Val(gst2), "########0.00"))
                        gst2tot = gst2tot + gst2
                        jj = jj + 1
                        .MSHFlexGrid1.set_TextMatrix(ii, jj + c, Format(Val(gst0), "########0.00"))
                        gst0tot = gst0tot + gst0
                        jj = jj + 1
                        .MSHFlexGrid1.set_TextMatrix(ii, jj + c, Format(Val(gst1), "########0.00"))
                        gst1tot = gst1tot + gst1
                        gst2 = 0
                        gst0 = 0
                        gst1 = 0
                        ' A row is added for the next date, and every date-level sum is cleared so
                        ' the next date starts from zero.
                        .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                        ii = ii + 1
                        mtot = 0
                        svalue = 0
                        pdis = 0
                        totdis2 = 0
                        freeval = 0
                        tcashdis = 0
                        froff = 0
                        rndoff = 0
                        gtot = 0
                        ' caseno was set from this same row, so the test holds and the invoice
                        ' list starts empty for the next date.
                        If ctext = caseno Then
                            Tinvno = ""
                        End If
                    End If
                Loop
            End If
            ' Writes the last date's row from the sums that are still open, using the same column
            ' layout as the in-loop flush, and adds them to the report totals.
            .MSHFlexGrid1.set_TextMatrix(ii, 1, Format(mtot, "########0.00"))
            .MSHFlexGrid1.set_TextMatrix(ii, 2, Format(svalue, "########0.00"))
            .MSHFlexGrid1.set_TextMatrix(ii, 3, Format(pdis, "########0.00"))
            .MSHFlexGrid1.set_TextMatrix(ii, 4, Format(totdis2, "########0.00"))
            .MSHFlexGrid1.set_TextMatrix(ii, 5, Format(freeval, "########0.00"))
            netbill = netbill + freeval
            freeval = 0

            c = 5
            jj = 1
            For i = jj To lineno
                .MSHFlexGrid1.set_TextMatrix(ii, c + jj, Format(p_nstk(i), "########0.00"))
                .MSHFlexGrid1.set_TextMatrix(ii, c + jj + 1, Format(p_on(i), "########0.00"))
                .MSHFlexGrid1.set_TextMatrix(ii, c + jj + 2, Format(p_sstk(i), "########0.00"))
                .MSHFlexGrid1.set_TextMatrix(ii, c + jj + 3, Format(p_sale(i), "########0.00"))
                .MSHFlexGrid1.set_TextMatrix(ii, c + jj + 4, Format(p_ssale2(i), "########0.00"))
                p_nstk1(i) = p_nstk1(i) + CDbl(Format(p_nstk(i), "########0.00"))
                p_ssale1(i) = p_ssale1(i) + CDbl(Format(p_on(i), "########0.00"))
                p_ttax1(i) = p_ttax1(i) + CDbl(Format(p_sstk(i), "########0.00"))
                p_sstk1(i) = p_sstk1(i) + CDbl(Format(p_sale(i), "########0.00"))
                p_ttax2(i) = p_ttax2(i) + CDbl(Format(p_ssale2(i), "########0.00"))
                jj = jj + 5
            Next

            ' rec6 is at EOF after the earlier walk, so this loop does not run and lineno stays at
            ' 1.
            lineno = 1
            Do While rec6.EOF <> True
                ptax(lineno) = rec6.Fields("pname").Value
                p_twtax(lineno) = 0
                p_twtax2(lineno) = 0
                p_ssale(lineno) = 0
                p_ttax(lineno) = 0
                p_nstk2(lineno) = 0
                p_nstk(lineno) = 0
                p_on(lineno) = 0
                p_sstk(lineno) = 0
                p_sale(lineno) = 0
                p_ssale2(lineno) = 0
                lineno = lineno + 1
                rec6.MoveNext()
            Loop
            jj = jj - 5
            .MSHFlexGrid1.set_TextMatrix(ii, c + jj, Format(tcashdis, "########0.00"))
            jj = jj + 1
            .MSHFlexGrid1.set_TextMatrix(ii, c + jj, Format(froff, "########0.00"))
            jj = jj + 1
            .MSHFlexGrid1.set_TextMatrix(ii, c + jj, Format(rndoff, "########0.00"))
            jj = jj + 1
            .MSHFlexGrid1.set_TextMatrix(ii, c + jj, Format(gtot, "########0.00"))
            jj = jj + 1
            .MSHFlexGrid1.set_TextMatrix(ii, c + jj, Tinvno)
            jj = jj + 1
            .MSHFlexGrid1.set_TextMatrix(ii, jj + c, Format(Val(gst2), "########0.00"))
            gst2tot = gst2tot + gst2
            jj = jj + 1
            .MSHFlexGrid1.set_TextMatrix(ii, jj + c, Format(Val(gst0), "########0.00"))
            gst0tot = gst0tot + gst0
            jj = jj + 1
            .MSHFlexGrid1.set_TextMatrix(ii, jj + c, Format(Val(gst1), "########0.00"))
            gst1tot = gst1tot + gst1
            gst2 = 0
            gst0 = 0
            gst1 = 0
            ' Skips one row as a blank separator and puts the totals on the row after it.
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 2
            ii = ii + 2

            ' CellBackColor colours only the current cell, so Row and Col are set before each cell
            ' is coloured.
            .MSHFlexGrid1.Row = ii
            .MSHFlexGrid1.Col = 0
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.set_TextMatrix(ii, 0, "TOTAL : ")
            .MSHFlexGrid1.Row = ii
            .MSHFlexGrid1.Col = 1
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.set_TextMatrix(ii, 1, Format(tgross, "########0.00"))
            .MSHFlexGrid1.Row = ii
            .MSHFlexGrid1.Col = 2
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.set_TextMatrix(ii, 2, Format(Sgtot, "########0.00"))
            .MSHFlexGrid1.Row = ii
            .MSHFlexGrid1.Col = 3
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.set_TextMatrix(ii, 3, Format(pdis01, "########0.00"))
            .MSHFlexGrid1.Row = ii
            .MSHFlexGrid1.Col = 4
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.set_TextMatrix(ii, 4, Format(normtot, "########0.00"))
            .MSHFlexGrid1.Row = ii
            .MSHFlexGrid1.Col = 5
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.set_TextMatrix(ii, 5, Format(netbill, "########0.00"))

            If rec6.RecordCount > 0 Then
                rec6.MoveFirst()
            End If
            ' Writes the report-level sums for each party into its five columns. This loop walks
            ' rec6 once, so it covers exactly the n parties.
            jj = 1
            i = 1
            Do While rec6.EOF <> True
                .MSHFlexGrid1.Row = ii
                .MSHFlexGrid1.Col = c + jj
                .MSHFlexGrid1.CellBackColor = Color.Yellow
                .MSHFlexGrid1.set_TextMatrix(ii, c + jj, Format(p_nstk1(i), "########0.00"))
                .MSHFlexGrid1.Row = ii
                .MSHFlexGrid1.Col = c + jj + 1
                .MSHFlexGrid1.CellBackColor = Color.Yellow
                .MSHFlexGrid1.set_TextMatrix(ii, c + jj + 1, Format(p_ssale1(i), "########0.00"))
                .MSHFlexGrid1.Row = ii
                .MSHFlexGrid1.Col = c + jj + 2
                .MSHFlexGrid1.CellBackColor = Color.Yellow
                .MSHFlexGrid1.set_TextMatrix(ii, c + jj + 2, Format(p_ttax1(i), "########0.00"))
                .MSHFlexGrid1.Row = ii
                .MSHFlexGrid1.Col = c + jj + 3
                .MSHFlexGrid1.CellBackColor = Color.Yellow
                .MSHFlexGrid1.set_TextMatrix(ii, c + jj + 3, Format(p_sstk1(i), "########0.00"))
                .MSHFlexGrid1.Row = ii
                .MSHFlexGrid1.Col = c + jj + 3
                .MSHFlexGrid1.CellBackColor = Color.Yellow
                .MSHFlexGrid1.set_TextMatrix(ii, c + jj + 4, Format(p_ttax2(i), "########0.00"))
                .MSHFlexGrid1.Row = ii
                .MSHFlexGrid1.Col = c + jj + 4
                .MSHFlexGrid1.CellBackColor = Color.Yellow
                rec6.MoveNext()
                jj = jj + 5
                i = i + 1
            Loop

            ' The recordsets are released while the connection is still open, because the totals
            ' loop no longer reads from them.
            If Not IsNothing(rec1) Then
                If rec1.State = 1 Then rec1.Close()
                rec1 = Nothing
            End If

            If Not IsNothing(rec6) Then
                If rec6.State = 1 Then rec6.Close()
                rec6 = Nothing
            End If

            If Not IsNothing(rec5) Then
                If rec5.State = 1 Then rec5.Close()
                rec5 = Nothing
            End If

            ' jj is now 1+5n, so these cells are CASH DISC, ADJ/FRT, ROUND OFF and GROSS. The step
            ' of 2 then skips BILLS INCLUDED, which has no total, and lands on CGST.
            .MSHFlexGrid1.Row = ii
            .MSHFlexGrid1.Col = jj + c
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.set_TextMatrix(ii, jj + c, Format(tcashdis0, "########0.00"))
            jj = jj + 1
            .MSHFlexGrid1.Row = ii
            .MSHFlexGrid1.Col = jj + c
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.set_TextMatrix(ii, jj + c, Format(froff0, "########0.00"))
            jj = jj + 1
            .MSHFlexGrid1.Row = ii
            .MSHFlexGrid1.Col = jj + c
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.set_TextMatrix(ii, jj + c, Format(rndoff1, "########0.00"))
            jj = jj + 1
            .MSHFlexGrid1.Row = ii
            .MSHFlexGrid1.Col = jj + c
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.set_TextMatrix(ii, jj + c, Format(gtot1, "########0.00"))
            jj = jj + 2
            .MSHFlexGrid1.Row = ii
            .MSHFlexGrid1.Col = jj + c
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.set_TextMatrix(ii, jj + c, Format(Val(gst2tot), "########0.00"))
            jj = jj + 1
            .MSHFlexGrid1.Row = ii
            .MSHFlexGrid1.Col = jj + c
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.set_TextMatrix(ii, jj + c, Format(Val(gst0tot), "########0.00"))
            jj = jj + 1
            .MSHFlexGrid1.Row = ii
            .MSHFlexGrid1.Col = jj + c
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.set_TextMatrix(ii, jj + c, Format(Val(gst1tot), "########0.00"))
            ' Removes the last spare row from the end of the grid, so the yellow totals row
            ' becomes the final row.
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows - 1
            ii = ii - 1
        End With

        ' Closes the progress window opened on the first record. gr_ck stays 0 when it was never
        ' opened, for example when letterformat is not 0 or no rows matched.
        pmsCloseProcess(gr_ck)
        myobj1 = Nothing
        ' The user log gets the form caption and at most the first 200 characters of the
        ' date-range label.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        Mycon.Close()
        rec7 = Nothing : rec6 = Nothing : rec8 = Nothing : rec2 = Nothing : rec1 = Nothing : rec5 = Nothing
        ' The recordset references are dropped before GC.Collect runs, so the COM objects can be
        ' released straight away.
        GC.Collect()
    End Sub
End Class
