' Prepares and launches the tax-wise product detail report. It settles the report period, fills
' the temp table with each product and tax rate found in that period's documents, and fills
' temp333 with one row per company data file listed in Companylist. The user then makes company
' and tax choices on the shared SK_FrmCusparty form. These choices and the period are recorded as
' a new DispRecord stack entry and passed, in that order, to RG_VatWise_ProductInputCredit. The
' new stack depth and the array are handed back through the shared retval11.
Imports ADODB
Imports System.Data.OleDb
Imports PmsRenreviaNet.SK_ModGlobal
Imports PmsRenreviaNet.Sk_ModCusparty
Imports VB = Microsoft.VisualBasic
Imports PmsRenreviaNet.PrintReportV1Module
Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' The return type is unspecified, so it is Object. It returns retval11 only on the normal
    ''' path; every early Exit Function leaves the function value unset, so those paths return
    ''' Nothing.
    ''' </summary>
    Function RG_VatWise_ProductInputCredit_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object(,), ByVal LoginOperator As String, Optional ByVal D_pwd As String = "", Optional ByVal WArea1 As String = "")
        ' A failing statement is skipped and the next one runs. A failed open or query therefore
        ' leaves later steps working on closed or empty recordsets instead of raising an error.
        On Error Resume Next

        Dim ObjPmsErrorLog As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        Dim sDate, EDatechangeto As String
        Dim valueselected As String
        Dim SqlStr As String
        Dim rs As ADODB.Recordset
        Dim Cnt As Object
        Dim cn1 As ADODB.Connection
        Dim datafile As Object
        Dim dfile As String
        Dim dcon As String
        Dim Cnt1 As Object
        Dim D_comp As Object
        Dim Sqlcompany As String
        Dim strwidth, strcolumnwidthflag, strdffield As String
        Dim selectionvalue As Integer
        Dim i As Object

        ' The main connection is closed on every exit path below, including each cancellation.
        cn.Open(constring)

        ' myform is late-bound, so the form passed in must expose mshflexgrid1. Its grid is
        ' emptied even when the run is later cancelled.
        myform.mshflexgrid1.Rows = 0
        myform.mshflexgrid1.Cols = 0

        ' cdt1, cdt2 and h_cdt1 are shared fields, not locals. They carry the period into the
        ' stack entry and the report call.
        cdt1 = cddt1
        cdt2 = cddt2

        ' When the universal report date is not used, an unset period falls back to the company's
        ' financial year, and the date dialog is then shown every time. When it is used, the
        ' dialog appears only if a date is missing.
        If UseReportDateUniv = False Then

            rs = New ADODB.Recordset
            SqlStr = "SELECT yearfrom, yearto,prefix From company"
            rs.Open(SqlStr, cn, ADODB.CursorTypeEnum.adOpenStatic)

            ' A Date compared with "12:00:00 AM" matches only the default Date value. If either
            ' date is unset or invalid, both are replaced by yearfrom and yearto from the company
            ' table.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = rs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rs.Fields("yearto").Value
                cdt1.AddDays(1)
                h_cdt1 = rs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs.Close()
            ' A dialog result of 5 cancels the run before any table is touched.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                cn.Close()
                Exit Function
            End If
        Else
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    cn.Close()
                    Exit Function
                End If
            End If
        End If

        ' The backslash makes the slash literal whatever the locale's date separator is, giving
        ' the month-first text used inside Access # literals. For example, month 4, day 5 becomes
        ' 04/05/ followed by the four-digit year.
        sDate = Format$(cdt1, "MM\/dd\/yyyy")

        EDatechangeto = Format$(cdt2, "MM\/dd\/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2

        Dim rs1file1, rs2file1 As New ADODB.Recordset

        ' temp is emptied so it holds only this run's product and rate pairs.
        Cnt = "delete from temp"
        cn.Execute(CStr(Cnt))

        Dim inputcreditString, inputtransferString, inputcreditnoteString, inputsurplusString, salereportString, outputtransferString, samplemStr, outputdebitnoteString, sbreakageString, sholdString, challanString, sreturnString, tinreturnString, sreplaceinString, sPackreturnString, SReplaceoutString, sPackString, Replaceoutstring, TinReturnDetailString, SPurchaseString, PackReturnstring, sProcessingOutString, sProcessingInString As String
        ' Each query lists product numbers with a tax rate for one kind of document dated inside
        ' the period. batchno is grouped on but not selected, and DISTINCT then merges several
        ' batches of one product at one rate into a single row.
        inputcreditString = "select distinct purchasedetail.pno1,taxper from (purchasedetail left join purchase on purchase.sno=purchasedetail.sno) where sdate between # " & sDate & "# and # " & EDatechangeto & "# group by purchasedetail.pno1,batchno,purchasedetail.taxper"
        ' Transfer-based documents count only when their header has postinginreport set to true.
        inputtransferString = "select distinct transferindetail.pno1,taxper from (transferindetail left join transferin on transferindetail.sno=transferin.sno) where sdate between # " & sDate & "# and # " & EDatechangeto & "# and  postinginreport=true group by transferindetail.pno1,batchno,transferindetail.taxper"
        ' Credit, debit and return lines take the rate from taxtype, aliased taxper so every
        ' branch of the union lines up. They count only documents whose status is 'F'.
        inputcreditnoteString = "select distinct creditdetail.pno1,taxtype as taxper from (creditdetail left join credit on credit.creditno=creditdetail.creditno) where creditdate between # " & sDate & "# and # " & EDatechangeto & "# and status='F' group by creditdetail.pno1,batchno,creditdetail.taxtype"
        ' Surplus, shortage, breakage, hold, release and processing lines have no rate column of
        ' their own, so the product's purchasetax is joined in instead.
        inputsurplusString = "select distinct surplusdetail.pno1,product.purchasetax as taxper from (surplusdetail left join surplus on surplusdetail.invno=surplus.invno)left join product on surplusdetail.pno1=product.pno1 where invdate between # " & sDate & "# and # " & EDatechangeto & "# group by surplusdetail.pno1,batchno,product.purchasetax"
        salereportString = "select distinct saledetail.pno1,taxper from (saledetail left join sale on sale.invno=saledetail.invno) where invdate between # " & sDate & "# and # " & EDatechangeto & "# GROUP BY saledetail.pno1,batchno,saledetail.taxper"
        outputtransferString = "select distinct transferoutdetail.pno1,taxper from (transferoutdetail left join transferout on transferout.invno=transferoutdetail.invno) where invdate between # " & sDate & "# and # " & EDatechangeto & "# and  postinginreport=true group by transferoutdetail.pno1,batchno,transferoutdetail.taxper"
        samplemStr = "select distinct sampledetail.pno1,taxper from (sampledetail left join sample on sample.invno=sampledetail.invno) where invdate between # " & sDate & "# and # " & EDatechangeto & "# group by sampledetail.pno1,batchno,sampledetail.taxper "
        outputdebitnoteString = "select distinct debitdetail.pno1,taxtype as taxper from (debitdetail left join debit on debit.creditno=debitdetail.creditno) where creditdate between # " & sDate & "# and # " & EDatechangeto & "# and status='F' group by debitdetail.pno1,batchno,debitdetail.taxtype"
        sbreakageString = "select distinct shortagedetail.pno1,product.purchasetax as taxper from (shortagedetail left join shortage on shortage.invno=shortagedetail.invno)left join product on shortagedetail.pno1=product.pno1  where invdate between # " & sDate & "# and # " & EDatechangeto & "# group by shortagedetail.pno1,batchno,product.purchasetax"
        sholdString = "select distinct breakagedetail.pno1,product.purchasetax as taxper from (breakagedetail left join breakage on breakagedetail.invno=breakage.invno)left join product on breakagedetail.pno1=product.pno1  where invdate between # " & sDate & "# and # " & EDatechangeto & "#  group by breakagedetail.pno1,batchno,product.purchasetax"
        challanString = "select distinct holddetail.pno1,product.purchasetax as taxper from (holddetail left join hold on hold.invno=holddetail.invno)left join product on holddetail.pno1=product.pno1 where invdate between # " & sDate & "# and # " & EDatechangeto & "# group by holddetail.pno1,batchno,product.purchasetax"
        sreturnString = "select distinct challandetail.pno1,taxper from (challandetail left join challan on challandetail.sno=challan.sno) where sdate between # " & sDate & "# and # " & EDatechangeto & "# group by challandetail.pno1,batchno,challandetail.taxper"
        tinreturnString = "select distinct salesreturndetail.pno1,taxtype as  taxper from (salesreturndetail left join sale on sale.invno=salesreturndetail.creditno) where invdate between # " & sDate & "# and # " & EDatechangeto & "# and status='F' group by salesreturndetail.pno1,batchno,salesreturndetail.taxtype"
        sreplaceinString = "select distinct toutreturndetail.pno1,taxtype as taxper from (toutreturndetail left join transferout on transferout.invno=toutreturndetail.creditno) where invdate between # " & sDate & "# and # " & EDatechangeto & "# and status='F' and postinginreport=true group by toutreturndetail.pno1,batchno,toutreturndetail.taxtype"
        sPackreturnString = "select distinct releasedetail.pno1,product.purchasetax as taxper from (releasedetail left join release on release.invno=releasedetail.invno)left join product on releasedetail.pno1=product.pno1 where invdate between # " & sDate & "# and # " & EDatechangeto & "# group by releasedetail.pno1,batchno,product.purchasetax"
        SReplaceoutString = "select distinct replaceindetail.pno1,taxtype as taxper from (replaceindetail left join replacein on replacein.creditno =replaceindetail.creditno) where creditdate between # " & sDate & "# and # " & EDatechangeto & "# and status='F' group by replaceindetail.pno1,batchno,replaceindetail.taxtype"
        ' Packs flagged convert are excluded here and in pack returns.
        sPackString = "select distinct packdetail.pno1,taxper from (packdetail left join pack on packdetail.invno=pack.invno) where invdate between # " & sDate & "# and # " & EDatechangeto & "# and convert=false group by packdetail.pno1,batchno,packdetail.taxper"
        Replaceoutstring = "select distinct replaceoutdetail.pno1,taxper from (replaceoutdetail left join replaceout on replaceout.invno=replaceoutdetail.invno) where invdate between # " & sDate & "# and # " & EDatechangeto & "# group by replaceoutdetail.pno1,batchno,replaceoutdetail.taxper"
        ' Return lines are dated by the header document they are joined to through creditno, not
        ' by a date of their own.
        TinReturnDetailString = "select distinct TinReturnDetail.pno1,taxtype as taxper from (TinReturnDetail left join transferin on TinReturnDetail.creditno=transferin.sno) where transferin.sdate between # " & sDate & "# and # " & EDatechangeto & "# and status='F' and  postinginreport=true group by TinReturnDetail.pno1,batchno,TinReturnDetail.taxtype"
        SPurchaseString = "select distinct PurReturnDetail.pno1,taxtype as taxper from (PurReturnDetail left join purchase on PurReturnDetail.creditno=purchase.sno) where purchase.sdate between # " & sDate & "# and # " & EDatechangeto & "# and status='F' group by PurReturnDetail.pno1,batchno,PurReturnDetail.taxtype"
        PackReturnstring = "select distinct packreturndetail.pno1,taxtype as taxper from (packreturndetail left join PACK on packreturndetail.creditno=PACK.INVNO) where pACK.INVDATE between # " & sDate & "# and # " & EDatechangeto & "# and status='F' and convert=false group by packreturndetail.pno1,batchno,packreturndetail.taxtype"
        ' Processing lines are dated by the PROCESSING header matched on processingname. The
        ' outgoing and incoming product columns are both renamed pno1 so they fit the union.
        sProcessingOutString = "select distinct processingoutdetail.outpno1 as pno1,product.purchasetax as taxper from (processingoutdetail LEFT join PROCESSING on processingoutdetail.processingname = PROCESSING.processingname)left join product on processingoutdetail.Outpno1=product.pno1 where PROCESSING.dateofprocessing between # " & sDate & "# and # " & EDatechangeto & "#  group by processingoutdetail.outpno1,processingoutdetail.BatchNo,product.purchasetax"
        sProcessingInString = "select distinct processingindetail.inpno1 as pno1,product.purchasetax as taxper from (processingINdetail LEFT join PROCESSING on processingINdetail.processingname = PROCESSING.processingname)left join product on processingINdetail.Inpno1=product.pno1 where PROCESSING.dateofprocessing between # " & sDate & "# and # " & EDatechangeto & "# group by processingINdetail.inpno1,processingINdetail.BatchNo,product.purchasetax"

        ' UNION ALL keeps every branch's rows and the outer DISTINCT removes pairs repeated across
        ' document types. A product bought and sold at one rate therefore gives one row, while a
        ' product seen at two rates gives two. Chr(13) only separates the branches in the text.
        SqlStr = "Select distinct pno1,taxper from (" & inputcreditString & Chr(13) & " UNION ALL " & Chr(13) & inputtransferString & Chr(13) & " UNION ALL " & Chr(13) & inputcreditnoteString & Chr(13) & " UNION ALL " & Chr(13) & inputsurplusString & Chr(13) & " UNION ALL " & Chr(13) & salereportString & Chr(13) & " UNION ALL " & Chr(13) & outputtransferString & Chr(13) & " UNION ALL " & Chr(13) & samplemStr & Chr(13) & " UNION ALL " & Chr(13) & outputdebitnoteString & Chr(13) & " UNION ALL " & Chr(13) & sbreakageString & Chr(13) & " UNION ALL " & Chr(13) & sholdString & Chr(13) & " UNION ALL " & Chr(13) & challanString & Chr(13) & " UNION ALL " & Chr(13) & sreturnString & Chr(13) & " UNION ALL " & Chr(13) & tinreturnString & Chr(13) & " UNION ALL " & Chr(13) & sreplaceinString & Chr(13) & " UNION ALL " & Chr(13) & sPackreturnString & Chr(13) & " UNION ALL " & Chr(13) & SReplaceoutString & Chr(13) & " UNION ALL " & Chr(13) & sPackString & Chr(13) & " UNION ALL " & Chr(13) & Replaceoutstring & Chr(13) & " UNION ALL " & Chr(13) & TinReturnDetailString & Chr(13) & " UNION ALL " & Chr(13) & SPurchaseString & Chr(13) & " UNION ALL " & Chr(13) & PackReturnstring & Chr(13) & " UNION ALL " & Chr(13) & sProcessingOutString & Chr(13) & " UNION ALL " & Chr(13) & sProcessingInString & ")"
        rs1file1.Open(SqlStr, cn, ADODB.CursorTypeEnum.adOpenStatic)
        ' A State of 1 means the recordset is open. If the query failed, it stays closed and temp
        ' stays empty.
        If rs1file1.State = 1 Then
            If rs1file1.RecordCount > 0 Then
                While Not rs1file1.EOF
                    ' pno1 goes unquoted into numeric dlong1. The rate goes into text dstring1
                    ' with apostrophes doubled, and appending "" turns a Null rate into an empty
                    ' string.
                    Cnt = "insert into temp(dlong1,dstring1)values(" & rs1file1.Fields("pno1").Value & ",'" & Replace(rs1file1.Fields("taxper").Value & "", "'", "''") & "')"
                    cn.Execute(CStr(Cnt))
                    rs1file1.MoveNext()
                End While
            End If
            rs1file1.Close()
        End If

        ' temp333 is rebuilt on each run as the list of company files offered for selection.
        cn.Execute("DELETE * From temp333")

        rs1file1 = Nothing
        rs1file1 = New ADODB.Recordset
        ' Cnt now holds the Companylist row count. Below it decides which selection layout is
        ' shown and how the picks are read.
        rs1file1.Open("Select * From Companylist", cn, ADODB.CursorTypeEnum.adOpenStatic)

        Cnt = rs1file1.RecordCount
        cn1 = New ADODB.Connection
        If Cnt > 0 Then
            Do While rs1file1.EOF = False
                If Not IsDBNull(rs1file1.Fields("Datafile").Value) Then
                    datafile = rs1file1.Fields("Datafile").Value
                Else
                    datafile = ""
                End If

                ' Datafile is a path under WArea1 without extension. A backslash is added only
                ' when missing, so "\data" and "data" both become WArea1 plus "\data.accdb". A
                ' Null Datafile yields WArea1 plus "\.accdb".
                If VB.Left(datafile, 1) = "\" Then
                    dfile = WArea1 & datafile & ".accdb"
                Else
                    dfile = WArea1 & "\" & datafile & ".accdb"
                End If
                ' Each company file is opened through the ACE OLE DB provider with the database
                ' password D_pwd.
                dcon = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & dfile & ";Persist Security Info=False;Jet OLEDB:Database Password=" & D_pwd
                ' One connection object serves every company, and the previous file is closed
                ' before the next one is opened.
                If cn1.State = 1 Then
                    cn1.Close()
                End If
                cn1.Open(dcon)

                If IsDBNull(rs1file1.Fields("companyno").Value) = True Then
                    D_comp = rs1file1.Fields("companyno").Value
                Else
                    D_comp = rs1file1.Fields("companyno").Value
                End If
                ' Only the first Company row of each file is used, because its fields are read
                ' without moving through the recordset. A file whose Company table is empty adds
                ' no row.
                rs2file1.Open("Select * From Company", cn1, ADODB.CursorTypeEnum.adOpenStatic)
                Cnt1 = rs2file1.RecordCount

                If Cnt1 > 0 Then
                    ' Columns act as generic slots. dstring holds the company info, and pno and
                    ' barcodepno hold the year start and end as day/month/year. mfg holds the year
                    ' start as month/day/two-digit year, packing the whole connection string, and
                    ' dstring1 the data file name.
                    Sqlcompany = "insert into temp333 (dstring,pno,barcodepno,mfg,packing,dstring1) values('" & Replace(rs2file1.Fields("companyinfo").Value & "", "'", "''") & "','" & Format(rs2file1.Fields("yearfrom").Value, "dd/MM/yyyy") & "','" & Format(rs2file1.Fields("yearto").Value, "dd/MM/yyyy") & "','" & Format(rs2file1.Fields("yearfrom").Value, "MM/dd/yy") & "','" & Replace(dcon, "'", "''") & "','" & Replace(rs1file1.Fields("Datafile").Value & "", "'", "''") & "')"
                    cn.Execute(Sqlcompany)
                End If
                rs2file1.Close()
                rs1file1.MoveNext()
            Loop
        End If
        rs1file1.Close()
        If cn1.State = 1 Then
            cn1.Close()
        End If

        ' The shared selection form is closed before it is loaded for this report.
        SK_FrmCusparty.Close()

        ' The tax list holds parties whose code is an account in taxplan with applicablefor 2,
        ' sorted by name.
        SqlStr = "SELECT party.pname,party.pcode FROM party  WHERE party.pcode in (select account from taxplan where applicablefor=2) ORDER BY party.pname"
        ' With company files present, the form shows the temp333 rows plus the tax list as a
        ' second list; otherwise only the tax list is shown. Widths of 1 keep the FYEAR and CONSTR
        ' columns practically hidden.
        If Cnt > 0 Then
            selectionvalue = 1
            strdffield = "COMPANY INFO,FROM YEAR,TO YEAR,FYEAR,CONSTR,DATAFILE"
            strwidth = "3500,1500,1500,1,1,1500"
            strcolumnwidthflag = "1,1,1,1,1,1"
            inputcreditString = "SELECT dstring,pno,barcodepno,mfg,packing,dstring1 FROM temp333"
            valueselected = "Selection For Company Information "
            Call Sk_LoadCusparty(inputcreditString, 0, strdffield, strwidth, strcolumnwidthflag, 2, cn, 1, "", "", "", 0, "", "", "", 0, Nothing, SqlStr, 0, "SELECT TAX,CODE", "3000,1000", "1,1", 1, cn, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, valueselected, "", "", False)
            ' A checked cbCheckReject on the form means the user cancelled.
            If SK_FrmCusparty.cbCheckReject.Checked = True Then cn.Close() : Exit Function
        Else
            valueselected = "Tax Wise Selection"
            Call Sk_LoadCusparty(SqlStr, 0, "SELECT TAX,CODE", "3000,1000", "1,1", 1, cn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, valueselected, "", "", False)
            If SK_FrmCusparty.cbCheckReject.Checked = True Then cn.Close() : Exit Function
        End If

        ' The loops below start at row 1, so a one-row grid offers nothing to pick and the run
        ' ends.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            SK_FrmCusparty.Close()
            cn.Close()
            Exit Function
        End If
        Dim selectedcompanyinfo As String
        Dim j As Object
        Dim selectedtax As String
        Dim selectedcompanyinfoFlag As Object
        selectedcompanyinfoFlag = 0
        selectedcompanyinfo = ""
        selectedtax = ""
        ' With no company files, column 3 of each MSHFlexGrid1 row whose column 1 reads 1 is
        ' joined with commas, and selectedtax stays empty. For example, ticked rows holding A and
        ' C give "A,C".
        If Cnt = 0 Then
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1) = 1 Then
                    If selectedcompanyinfo = "" Then
                        selectedcompanyinfo = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                    Else
                        selectedcompanyinfo = selectedcompanyinfo + "," + SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                    End If
                    selectedcompanyinfoFlag = selectedcompanyinfoFlag + 1
                End If
            Next
            ' If no row is ticked, every row's column 3 value is joined instead.
            If selectedcompanyinfoFlag = 0 Then
                For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If selectedcompanyinfo = "" Then
                        selectedcompanyinfo = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                    Else
                        selectedcompanyinfo = selectedcompanyinfo + "," + SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                    End If
                Next
            End If
        Else
            ' selectedtax takes column 6 of the ticked MSHFlexGrid1 row. If several are ticked,
            ' the last one in grid order wins.
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1) = 1 Then
                    selectedtax = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 6)
                End If
            Next

            ' Ticked MSHFlexGrid3 rows supply the column 3 values joined into selectedcompanyinfo.
            For i = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 1) = 1 Then
                    If selectedcompanyinfo = "" Then
                        selectedcompanyinfo = SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 3)
                    Else
                        selectedcompanyinfo = selectedcompanyinfo + "," + SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 3)
                    End If
                    selectedcompanyinfoFlag = selectedcompanyinfoFlag + 1
                End If
            Next
            ' As above, if nothing is ticked, every row of MSHFlexGrid3 is taken.
            If selectedcompanyinfoFlag = 0 Then
                For j = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                    If selectedcompanyinfo = "" Then
                        selectedcompanyinfo = SK_FrmCusparty.MSHFlexGrid3.TextMatrix(j, 3)
                    Else
                        selectedcompanyinfo = selectedcompanyinfo + "," + SK_FrmCusparty.MSHFlexGrid3.TextMatrix(j, 3)
                    End If
                Next
            End If
            ' This check exists only in the company layout. Without a ticked MSHFlexGrid1 row the
            ' run stops with a message.
            If selectedtax = "" Then
                MsgBox("Please Select Company Info")
                cn.Close()
                Exit Function
            End If
        End If

        SK_FrmCusparty.Close()

        ' DispStack is passed ByVal, so the caller sees the increment only through the returned
        ' retval11. DispRecord is an array, so the new row is written into the caller's own array.
        ' An index beyond its bounds raises an error that Resume Next skips.
        DispStack = DispStack + 1
        ' Column 0 is a key made of a label, PMS and 5 joined by "|". Columns 1 to 8 store the
        ' same arguments passed to the report call below.
        DispRecord(DispStack, 0) = "ACCOUNT BOOKS REGISTER STOCKREPORT TAXWISE PRODUCTDETAIL|PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = sDate
        DispRecord(DispStack, 4) = EDatechangeto
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = selectedcompanyinfo
        DispRecord(DispStack, 8) = selectedtax
        ' The report runs only after the stack entry is recorded. It receives the period both as
        ' formatted text and as Date values, plus the comma-joined company values and the tax
        ' choice.
        RG_VatWise_ProductInputCredit(myform, constring, sDate, EDatechangeto, cdt1, cdt2, selectedcompanyinfo, selectedtax)

        ' retval11 is shared, so it is cleared to hold only this run's stack depth and array,
        ' paired with "1" and "2".
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)

        RG_VatWise_ProductInputCredit_Main = retval11
        cn.Close()
        Exit Function

    End Function

End Class
