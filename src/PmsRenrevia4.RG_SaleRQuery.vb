Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports ADODB
Partial Public Class PmsRenrevia4
	
	
    ''' <summary>
    ''' Builds report queries for sales and transfer-out invoices, and reads per-party figures from
    ''' Footerdetail for a date range. RG_SaleRQuery does not run the invoice query: it composes the
    ''' SQL text, clears temp1 and returns the statements joined by @. Sk_AccountInFooterdetail
    ''' counts distinct party codes above zero. Sk_AcNameInFooterdetail fills five arrays with the
    ''' distinct party names in column 0. Sk_AcValueInFooterdetail_SR then writes a signed amount
    ''' per name into column 1 of such an array, so it needs an array shaped by the name pass first.
    ''' Each function opens its own connection from the given string and runs under On Error Resume
    ''' Next, so failures leave default values instead of raising.
    ''' </summary>
    Public Function RG_SaleRQuery(ByVal constring As Object, ByVal p_Dt1 As Object, ByVal p_Dt2 As Object, ByVal ptype As Object, ByVal Series As Object) As String
        ' Errors never reach the caller. If the connection fails to open, the delete is skipped,
        ' but the query text is still built and returned.
        On Error Resume Next

        Dim sSql As Object
        Dim strPartyTable As Object
        Dim strTemp3Table As Object
        Dim strCmpTable As Object
        Dim strResult As String
        Dim clserror As New clsPmsErrorLog

        Dim cn As New ADODB.Connection

        cn.Open(constring)


        ' Series is raw SQL condition text placed inside parentheses, and an empty value means no
        ' series filter. When a series is given, the results also sort by SeriesName.
        If Series = "" Then
            ' ptype 1 reads sale, 2 reads transferout and 3 unions both. Any other value leaves
            ' sSql unset, and the returned text then starts with @.
            If ptype = 1 Then

                sSql = "SELECT type, invno,  invdate,  lrno,  orderdate,  transport,  nofcases,  challanno,  challandate,  pcode,  amount,  saletax,  saletaxper,  tot,  totper,  gross,  cashdiscount,  cashdiscountper,  noitem,  paid,total, taxes, extratot, extratotper,lrdate, msrno, frieght, remarks, taxno, totaltax, duedate, invoicetype, bank, prodwisetax, prodwisediscount, address1, address2, rdpermit, adjustment, orderno, postinginaccount, postinginreport, padjustment, roundedoff, privatemark, numberd, cashdiscounton,camount, cprodtax, cproddiscount,  cgross, cnoofitem,lrdispatch, couriername, consgno, consgdate,OtherAdj From sale where invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "# ORDER BY invdate,CSNO"
            ElseIf ptype = 2 Then
                sSql = "SELECT type,  invno,  invdate,  lrno,  orderdate,  transport,  nofcases,  challanno,  challandate,  pcode,  amount,  saletax,  saletaxper,  tot,  totper,  gross,  cashdiscount,  cashdiscountper,  noitem,  paid,total, taxes, extratot, extratotper,lrdate, msrno, frieght, remarks, taxno, totaltax, duedate, invoicetype, bank, prodwisetax, prodwisediscount, address1, address2, rdpermit, adjustment, orderno, postinginaccount, postinginreport, padjustment, roundedoff, privatemark, numberd, cashdiscounton,camount, cprodtax, cproddiscount,  cgross, cnoofitem,lrdispatch, couriername, consgno, consgdate,OtherAdj From transferout  where invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "# ORDER BY invdate,CSNO"
            ElseIf ptype = 3 Then
                ' Dates are placed between # as date literals, so p_Dt1 and p_Dt2 must be text the
                ' database reads as dates. The union is sorted by type, then by date and CSNO.
                sSql = "SELECT type,  invno,  invdate,  lrno,  orderdate,  transport,  nofcases,  challanno,  challandate,  pcode,  amount,  saletax,  saletaxper,  tot,  totper,  gross,  cashdiscount,  cashdiscountper,  noitem,  paid,total, taxes, extratot, extratotper,lrdate, msrno, frieght, remarks, taxno, totaltax, duedate, invoicetype, bank, prodwisetax, prodwisediscount, address1, address2, rdpermit, adjustment, orderno, postinginaccount, postinginreport, padjustment, roundedoff, privatemark, numberd, cashdiscounton,camount, cprodtax, cproddiscount,  cgross, cnoofitem,lrdispatch, couriername, consgno, consgdate,OtherAdj From sale where invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "#" & "Union " & "SELECT type,  invno,  invdate,  lrno,  orderdate,  transport,  nofcases,  challanno,  challandate,  pcode,  amount,  saletax,  saletaxper,  tot,  totper,  gross,  cashdiscount,  cashdiscountper,  noitem,  paid,total, taxes, extratot, extratotper,lrdate, msrno, frieght, remarks, taxno, totaltax, duedate, invoicetype, bank, prodwisetax, prodwisediscount, address1, address2, rdpermit, adjustment, orderno, postinginaccount, postinginreport, padjustment, roundedoff, privatemark, numberd, cashdiscounton,camount, cprodtax, cproddiscount,  cgross, cnoofitem,lrdispatch, couriername, consgno, consgdate,OtherAdj From transferout where invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "# order by type,invdate,CSNO "
            End If
        Else
            If ptype = 1 Then
                sSql = "SELECT type,  invno,  invdate,  lrno,  orderdate,  transport,  nofcases,  challanno,  challandate,  pcode,  amount,  saletax,  saletaxper,  tot,  totper,  gross,  cashdiscount,  cashdiscountper,  noitem,  paid,total, taxes, extratot, extratotper,lrdate, msrno, frieght, remarks, taxno, totaltax, duedate, invoicetype, bank, prodwisetax, prodwisediscount, address1, address2, rdpermit, adjustment, orderno, postinginaccount, postinginreport, padjustment, roundedoff, privatemark, numberd, cashdiscounton,camount, cprodtax, cproddiscount,  cgross, cnoofitem,lrdispatch, couriername, consgno, consgdate,OtherAdj From sale where invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "# and (" & Series & ") ORDER BY invdate,SeriesName,CSNO"

            ElseIf ptype = 2 Then

                ' Unlike ptype 1 and 3, this branch adds no Series condition, so it builds the
                ' same query as when Series is empty.
                sSql = "SELECT type,  invno,  invdate,  lrno,  orderdate,  transport,  nofcases,  challanno,  challandate,  pcode,  amount,  saletax,  saletaxper,  tot,  totper,  gross,  cashdiscount,  cashdiscountper,  noitem,  paid,total, taxes, extratot, extratotper,lrdate, msrno, frieght, remarks, taxno, totaltax, duedate, invoicetype, bank, prodwisetax, prodwisediscount, address1, address2, rdpermit, adjustment, orderno, postinginaccount, postinginreport, padjustment, roundedoff, privatemark, numberd, cashdiscounton,camount, cprodtax, cproddiscount,  cgross, cnoofitem,lrdispatch, couriername, consgno, consgdate,OtherAdj From transferout  where invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "# ORDER BY invdate,CSNO"

            ElseIf ptype = 3 Then
                sSql = "SELECT type,  invno,  invdate,  lrno,  orderdate,  transport,  nofcases,  challanno,  challandate,  pcode,  amount,  saletax,  saletaxper,  tot,  totper,  gross,  cashdiscount,  cashdiscountper,  noitem,  paid,total, taxes, extratot, extratotper,lrdate, msrno, frieght, remarks, taxno, totaltax, duedate, invoicetype, bank, prodwisetax, prodwisediscount, address1, address2, rdpermit, adjustment, orderno, postinginaccount, postinginreport, padjustment, roundedoff, privatemark, numberd, cashdiscounton,camount, cprodtax, cproddiscount,  cgross, cnoofitem,lrdispatch, couriername, consgno, consgdate,OtherAdj From sale where invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "# and (" & Series & ") " & "Union " & "SELECT type,  invno,  invdate,  lrno,  orderdate,  transport,  nofcases,  challanno,  challandate,  pcode,  amount,  saletax,  saletaxper,  tot,  totper,  gross,  cashdiscount,  cashdiscountper,  noitem,  paid,total, taxes, extratot, extratotper,lrdate, msrno, frieght, remarks, taxno, totaltax, duedate, invoicetype, bank, prodwisetax, prodwisediscount, address1, address2, rdpermit, adjustment, orderno, postinginaccount, postinginreport, padjustment, roundedoff, privatemark, numberd, cashdiscounton,camount, cprodtax, cproddiscount,  cgross, cnoofitem,lrdispatch, couriername, consgno, consgdate,OtherAdj From transferout where invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "# order by type,invdate,SeriesName,CSNO "
            End If
        End If

        strPartyTable = "SELECT * FROM Party"
        strTemp3Table = "SELECT * FROM temp3"
        strCmpTable = "SELECT * FROM company"
        ' As a side effect, every row of temp1 is deleted each time the query text is built.
        cn.Execute("delete * from temp1")
        ' Example: ptype 1 gives the sale query followed by @SELECT * FROM Party@SELECT * FROM
        ' temp3@SELECT * FROM company, which is four statements separated by @.
        strResult = sSql & "@" & strPartyTable & "@" & strTemp3Table & "@" & strCmpTable

        If cn.State = 1 Then cn.Close()

        RG_SaleRQuery = strResult


    End Function

    ''' <summary>
    ''' Returns how many distinct party codes above zero appear in Footerdetail for the listed types
    ''' between the two dates. It returns 0 for an empty P_Type, for no rows or on an error.
    ''' </summary>
    Public Function Sk_AccountInFooterdetail(ByVal constring As String, ByVal P_Type As Object, ByVal P_Dt1 As String, ByVal P_Dt2 As String) As Long
        On Error Resume Next

        Sk_AccountInFooterdetail = 0

        Dim mSql As Object
        Dim mTotRec As Object
        Dim mVal As Object
        Dim clserror As New clsPmsErrorLog

        Dim cn As New ADODB.Connection

        cn.Open(constring)

        Dim Rs1 As New ADODB.Recordset
        ' P_Type is a comma list inserted as it stands into IN (...). An empty one returns 0
        ' without running a query.
        If P_Type = "" Then Exit Function
        If Rs1.State = 1 Then Rs1.Close()
        Rs1.Open("Select Distinct Footerdetail.Pcode From Footerdetail Where Footerdetail.type In (" & P_Type & ") And Footerdetail.mdate Between #" & P_Dt1 & "# And #" & P_Dt2 & "# and val(Footerdetail.pcode) > 0", cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)


        ' The count is taken only when rows exist and the first code is above zero. Otherwise
        ' mTotRec stays unset, the walk below is skipped and 0 is returned.
        If Rs1.EOF = False Then If Rs1.RecordCount > 0 Then If Rs1.Fields("PCODE").Value > 0 Then mTotRec = Rs1.RecordCount

        mVal = 0
        If mTotRec > 0 Then
            ' Rows are counted by walking the recordset, so the result equals the number of rows
            ' visited. DoEvents lets pending window messages run on each step.
            While Rs1.EOF = False
                mVal = mVal + 1
                Rs1.MoveNext()
                System.Windows.Forms.Application.DoEvents()
            End While
            Sk_AccountInFooterdetail = mVal
        End If
        Rs1.Close()
        If cn.State = 1 Then cn.Close()

    End Function
    ''' <summary>
    ''' Fills five ByRef arrays with the same distinct party names, sorted by name, in column 0.
    ''' Column 1 is left for later amounts, such as the ones Sk_AcValueInFooterdetail_SR writes.
    ''' </summary>
    Public Function Sk_AcNameInFooterdetail(ByVal constring As String, ByVal P_Type As Object, ByVal P_Dt1 As Object, ByVal P_Dt2 As Object, ByRef P_Marray As Object, ByRef P_Marray_SMan As Object, ByRef P_Marray_GTot As Object, ByRef P_Marray_Day As Object, ByRef P_Marray_Tot As Object) As Object
        On Error Resume Next

        Sk_AcNameInFooterdetail = 0

        Dim mSql As Object
        Dim mTotRec As Object
        Dim mCntR As Object
        Dim clserror As New clsPmsErrorLog

        Dim cn As New ADODB.Connection

        cn.Open(constring)

        Dim Rs1 As New ADODB.Recordset
        If P_Type = "" Then Exit Function
        If Rs1.State = 1 Then Rs1.Close()
        Rs1.Open("Select Distinct Party.Pname As Party " & " From Footerdetail INNER JOIN Party On Footerdetail.Pcode = Party.Pcode Where Footerdetail.type In (" & P_Type & ") And Footerdetail.mdate Between #" & P_Dt1 & "# And #" & P_Dt2 & "# Order By Party.Pname ASC", cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        mTotRec = Rs1.RecordCount
        ' Each array gets one row per name and two columns. For example, 3 names give ReDim (2,
        ' 1), which is rows 0 to 2. With no names the bound is clamped to 0, so one empty row
        ' remains instead of an empty array.
        mCntR = mTotRec - 1
        If mCntR < 0 Then mCntR = 0
        ReDim P_Marray(mCntR, 1)
        ReDim P_Marray_SMan(mCntR, 1)
        ReDim P_Marray_GTot(mCntR, 1)
        ReDim P_Marray_Day(mCntR, 1)
        ReDim P_Marray_Tot(mCntR, 1)

        If mTotRec > 0 Then
            mCntR = 0
            ' mCntR restarts at 0 and moves up with each record, so row i holds the i-th name in
            ' name order.
            While Rs1.EOF = False
                P_Marray(mCntR, 0) = Rs1.Fields("Party").Value
                P_Marray_SMan(mCntR, 0) = Rs1.Fields("Party").Value
                P_Marray_GTot(mCntR, 0) = Rs1.Fields("Party").Value
                P_Marray_Day(mCntR, 0) = Rs1.Fields("Party").Value
                P_Marray_Tot(mCntR, 0) = Rs1.Fields("Party").Value
                mCntR = mCntR + 1
                Rs1.MoveNext()
                System.Windows.Forms.Application.DoEvents()
            End While
        End If
        Rs1.Close()
        If cn.State = 1 Then cn.Close()

    End Function

    ''' <summary>
    ''' For each row of P_Marray, looks up the Footerdetail entry that matches P_Mno, P_Type and the
    ''' party name in column 0, and writes a signed amount into column 1.
    ''' </summary>
    Public Function Sk_AcValueInFooterdetail_SR(ByVal constring As String, ByVal P_Mno As Object, ByVal P_Type As Object, ByVal P_Drtype As Long, ByRef P_Marray As Object) As Object
        On Error Resume Next

        Sk_AcValueInFooterdetail_SR = 0

        Dim mSql As Object
        Dim mCntR As Object
        Dim mTotRec As Object
        Dim mPrevamt As Object
        Dim mCramt As Object
        Dim mDramt As Object
        Dim clserror As New clsPmsErrorLog
        Dim cn As New ADODB.Connection

        cn.Open(constring)

        Dim Rs1 As New ADODB.Recordset
        ' The bounds come from the first dimension, so every row built by Sk_AcNameInFooterdetail
        ' is visited.
        For mCntR = LBound(P_Marray) To UBound(P_Marray)
            mPrevamt = 0 : mDramt = 0 : mCramt = 0
            mTotRec = P_Marray(mCntR, 0)
            If Rs1.State = 1 Then Rs1.Close()
            ' Values are quoted with inner quotes doubled. Only the first matching record's
            ' amounts are read.
            Rs1.Open("Select Footerdetail.Cramount As Cramount, Footerdetail.Dramount As dramount From Footerdetail INNER JOIN Party On Footerdetail.Pcode = Party.Pcode Where Footerdetail.mno = '" & Replace(P_Mno & "", "'", "''") & "' And Footerdetail.Type = '" & Replace(P_Type & "", "'", "''") & "' And Party.Pname = '" & Replace(mTotRec & "", "'", "''") & "'", cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            mTotRec = Rs1.RecordCount
            If mTotRec > 0 Then
                If IsDBNull(Rs1.Fields("dramount").Value) = False Then mDramt = Rs1.Fields("dramount").Value
                If IsDBNull(Rs1.Fields("cramount").Value) = False Then mCramt = Rs1.Fields("cramount").Value
                ' P_Drtype 1 shows debit as positive and credit as negative, and any other value
                ' reverses the signs. If both amounts are above zero, the second test wins, so
                ' debit decides in either case. For example, type 1 with credit 50 and debit 0
                ' gives -50.
                If P_Drtype = 1 Then
                    If mCramt > 0 Then mPrevamt = -1 * Val(mCramt)
                    If mDramt > 0 Then mPrevamt = Val(mDramt)
                Else
                    If mCramt > 0 Then mPrevamt = Val(mCramt)
                    If mDramt > 0 Then mPrevamt = -1 * Val(mDramt)
                End If
            End If
            Rs1.Close()
            ' The amount is stored as text with two decimals, so -50 becomes -50.00. A row with no
            ' matching entry gets 0.00.
            P_Marray(mCntR, 1) = Format(Val(mPrevamt), "########0.00")
        Next

        If cn.State = 1 Then cn.Close()

    End Function
End Class
