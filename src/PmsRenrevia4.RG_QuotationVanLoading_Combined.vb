Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.Drawing.Printing
Imports ADODB

Partial Public Class PmsRenrevia4

    ''' <summary>
    ''' Fills the MSHFlexGrid1 grid on the passed form with a loading sheet for the quotations
    ''' listed in P_SALEINVNO, then shows the form and logs the run. A first query returns one row
    ''' per quotation line. It yields a header block, one grid row per quotation with product count,
    ''' weight and discounts summed over its lines, and a block of grand totals. A second query
    ''' groups the same lines by product and MRP into issue quantities, cases, weight and net
    ''' amount. Both recordsets share one ADODB connection, which is closed at CloseCon on both the
    ''' normal and the cancelled path. Between steps, JK_ReSetProgressbar can return True to abandon
    ''' the report.
    ''' </summary>
    Public Sub RG_QuotationVanLoading_Combined(ByVal myform As Object, ByVal constring As String, ByVal P_SALEINVNO As Object, ByVal P_RTYPE As Object)
        ' From here on, any statement that raises an error is skipped and the next one runs. A
        ' failed field conversion therefore leaves the target variable or cell as it was rather
        ' than stopping the report.
        On Error Resume Next
        Dim errlog As New clsPmsErrorLog


        Dim con As New ADODB.Connection
        ' The connection serves both queries and is closed only at CloseCon, so every exit route
        ' must pass through that label.
        con.Open(constring)
        Dim rs As New ADODB.Recordset, SqlStr As String
        Dim I As Integer, Ef As Integer, Ea As Integer, Eb As Integer

        Dim Ec As Integer, Dcx As Integer, Dcs As Integer
        Dim Invsrno1, Tg As String, T1, T2 As String
        Dim Tf As String, Tu As String, Dcv As String
        Dim Pa As Double, Po As Double, Pn As Double, Pm As Double, Pl As Double, Pk As Double
        Dim Pj As Double, Pi As Double, Ph As Double
        Dim Pg As Double, Pf As Double, Pe As Double, Pd As Double, Pc As Double, Db As Double
        Dim Da As Double, r_prod, Prod

        Dim Dc As Double, Dd As Double, De As Double, Df As Double, Dg As Double, Dh As Double, Di As Double
        Dim Dm As Double, Df1 As Double, Dg1 As Double, Dcd As Double

        Dim Dj, Dk, Dl As String
        Dim r As String, W As String, Tv As String, Ftv As String, Dv As String, DX As String, Dw As String

        Dim Dp, LcaseP As Object
        Dim Te As Object, Te1 As Object, Oi As Object, Oii As Object

        Dim Dn As Double, Du As Double, Dt As Double, Ds As Double, Dr As Double, Dq As Double, Fl As Double, Dev As Double
        Dim Dy As Double, Dz As Double, TVb As Double, DisValue As Double, DisValue1 As Double, DiamountwithP As Double
        Dim Ncase As Double, Dev1 As Double, Dpct As Double, Dcases As Double, Dpc As Double

        Dim Newfrom, Newto, ADiv, BDiv

        ' Clear empties the cell text only. The row and column counts are then set explicitly: row
        ' 0 holds the headers, and row 1 stays blank because every later row is appended at index
        ' Rows, starting from 2.
        myform.MSHFlexGrid1.Clear()

        Dim SpcDis As String, SpcPer As String
        Dim spcdisval As Object, SpcQty As Double

        myform.MSHFlexGrid1.Rows = 2
        myform.MSHFlexGrid1.set_Cols(12)

        myform.MSHFlexGrid1.FixedRows = 1
        myform.MSHFlexGrid1.set_TextMatrix(I, 0, "BILL NO / PRODUCT NAME")
        myform.MSHFlexGrid1.set_ColWidth(0, 2800)
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)

        myform.MSHFlexGrid1.set_TextMatrix(I, 1, "BILL DATE")
        myform.MSHFlexGrid1.set_ColWidth(1, 1200)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(1, 1)

        myform.MSHFlexGrid1.set_TextMatrix(I, 2, "PARTY / HQtr")
        myform.MSHFlexGrid1.set_ColWidth(2, 2500)
        myform.MSHFlexGrid1.set_ColAlignment(2, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(2, 1)

        myform.MSHFlexGrid1.set_TextMatrix(I, 3, "ADDRESS")
        myform.MSHFlexGrid1.set_ColWidth(3, 2500)
        myform.MSHFlexGrid1.set_ColAlignment(3, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(3, 1)

        myform.MSHFlexGrid1.set_TextMatrix(I, 4, "CITY")
        myform.MSHFlexGrid1.set_ColWidth(4, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(4, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(4, 1)

        myform.MSHFlexGrid1.set_TextMatrix(I, 5, "GROSS")
        myform.MSHFlexGrid1.set_ColWidth(5, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(5, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(5, 7)

        myform.MSHFlexGrid1.set_TextMatrix(I, 6, "TYPE")
        myform.MSHFlexGrid1.set_ColWidth(6, 1000)
        myform.MSHFlexGrid1.set_ColAlignment(6, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(6, 1)

        myform.MSHFlexGrid1.set_TextMatrix(I, 7, "N.PROD")
        myform.MSHFlexGrid1.set_ColWidth(7, 1000)
        myform.MSHFlexGrid1.set_ColAlignment(7, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(7, 7)

        myform.MSHFlexGrid1.set_TextMatrix(I, 8, "WEIGHT")
        myform.MSHFlexGrid1.set_ColWidth(8, 1300)
        myform.MSHFlexGrid1.set_ColAlignment(8, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(8, 7)

        myform.MSHFlexGrid1.set_TextMatrix(I, 9, "DIS1")
        myform.MSHFlexGrid1.set_ColWidth(9, 1200)
        myform.MSHFlexGrid1.set_ColAlignment(9, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(9, 7)

        myform.MSHFlexGrid1.set_TextMatrix(I, 10, "DIS2")
        myform.MSHFlexGrid1.set_ColWidth(10, 1200)
        myform.MSHFlexGrid1.set_ColAlignment(10, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(10, 7)

        myform.MSHFlexGrid1.set_TextMatrix(I, 11, "DISC")
        myform.MSHFlexGrid1.set_ColWidth(11, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(11, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(11, 7)
        ' The running totals and the "previous invoice" marker Dcv start empty, so the first
        ' record always opens a new invoice row.
        Tg = ""

        Tf = ""

        Ec = 0

        Dk = ""
        Dj = ""
        Dcv = ""
        Eb = 0
        Dcx = 0
        Dcs = 0
        Df1 = 0.0
        Dg1 = 0.0
        Dd = 0.0
        Dc = 0.0
        Db = 0.0
        Da = 0.0
        Dn = 0.0
        Dm = 0.0
        Pd = 0.0
        Dg = 0.0
        Dev = 0.0

        JK_ShowProgressbar("Quotation Van Loading Report", "Preparing...", myform, 0, 0, "")

        '=====GET DATA FROM QUOTATION  TO PARTY AGAINST USER AND BILLNO SELECTION====='
        rs = Nothing
        rs = New ADODB.Recordset
        ' The query returns one row per quotation line, carrying the quotation's header figures,
        ' customer, route and salesman. The displayed Invno is P_RTYPE plus a hyphen plus the
        ' number, with single quotes in P_RTYPE doubled. Invno1 keeps the bare number. P_SALEINVNO
        ' goes into the IN list exactly as given, so the caller must pass an already formatted,
        ' comma-separated list. Sorting by Len before Invno puts 9 before 10 within one date, and
        ' it keeps all lines of a quotation together, which the loop below relies on.
        rs.Open("SELECT party.pname As Salesman, district.districtname As HQR, '" & Replace(P_RTYPE & "", "'", "''") & "-' + quotation.invno As Invno, quotation.invdate As Invdate, party_1.pname As Party, party_1.address1 As Add1, party_1.address2 As Add2, party_1.city As City, quotation.invoicetype As Invtype, Product.pname As Product, QuotationDetail.batchtoprint As Scheme, QuotationDetail.discount As Dis,QuotationDetail.Quantity As Qty, quotation.cashdiscount As Cashdis, quotation.prodwisetax As Prodtax, quotation.frieght As Freight, '0.00' As Otheradj, quotation.roundedoff As Rnd, quotation.gross As Gross,quotation.total As total,quotationdetail.Amount As Amount,Product.weight As Weight,quotation.invno As Invno1 " & " FROM ((((quotation LEFT JOIN party ON quotation.salespersonno = party.pcode) INNER JOIN QuotationDetail ON quotation.invno = QuotationDetail.invno) LEFT JOIN product ON QuotationDetail.pno1 = product.pno1) LEFT JOIN party AS party_1 ON quotation.pcode = party_1.pcode) LEFT JOIN district ON party_1.partydistrict = district.districtno Where quotation.Invno In (" & P_SALEINVNO & ")" + " Order By quotation.Invdate,Len(quotation.Invno),quotation.Invno", con, ADODB.CursorTypeEnum.adOpenStatic)

        Ea = 0
        ' A static cursor gives a real RecordCount, so zero means none of the listed quotations
        ' matched and the whole report body is skipped.
        Ea = rs.RecordCount

        If Ea > 0 Then
            ' A True return abandons the report and jumps straight to connection cleanup, so the
            ' form is never shown. The same check is repeated before each heavy step and on every
            ' record.
            If JK_ReSetProgressbar("Quotation Van Loading Report ", "Preparing...", 0, 0, "", -1) = True Then GoTo CloseCon
            ' The salesman name and route come only from the first record in sort order, so with
            ' mixed quotations the header reflects the earliest one.
            Tu = rs.Fields("Salesman").Value

            I = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            myform.MSHFlexGrid1.set_TextMatrix(I, 0, "SALESMAN NAME : ")
            myform.MSHFlexGrid1.set_TextMatrix(I, 2, Tu)
            myform.MSHFlexGrid1.Row = I
            myform.MSHFlexGrid1.Col = 0
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.Row = I
            myform.MSHFlexGrid1.Col = 2
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow

            I = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            myform.MSHFlexGrid1.set_TextMatrix(I, 0, "ROUTE NAME : ")
            myform.MSHFlexGrid1.Row = I
            myform.MSHFlexGrid1.Col = 0
            myform.MSHFlexGrid1.Cellfontbold = True
            myform.MSHFlexGrid1.Row = I
            myform.MSHFlexGrid1.Col = 2
            myform.MSHFlexGrid1.Cellfontbold = True
            myform.MSHFlexGrid1.set_TextMatrix(I, 2, rs.Fields("HQR").Value.ToString)

            I = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            myform.MSHFlexGrid1.set_TextMatrix(I, 0, "TOTAL BILLS : ")
            myform.MSHFlexGrid1.Row = I
            myform.MSHFlexGrid1.Col = 0
            myform.MSHFlexGrid1.Cellfontbold = True
            myform.MSHFlexGrid1.Row = I
            myform.MSHFlexGrid1.Col = 2
            myform.MSHFlexGrid1.Cellfontbold = True
            Ef = I
            I = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            Do While Not rs.EOF
                If JK_ReSetProgressbar("Quotation Van Loading Report ", "Preparing...", 0, 0, "", -1) = True Then GoTo CloseCon
                Dj = rs.Fields("Invno").Value
                ' Because of the sort order, the first record's bare number is the start of the
                ' range shown beside TOTAL BILLS.
                If Tg = "" Then
                    Tg = rs.Fields("Invno1").Value
                End If

                If Dj <> Dcv Then
                    I = myform.MSHFlexGrid1.Rows

                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    myform.MSHFlexGrid1.set_TextMatrix(I, 0, rs.Fields("Invno").Value.ToString)
                    myform.MSHFlexGrid1.set_TextMatrix(I, 1, Format(CDate(rs.Fields("Invdate").Value), "dd/MM/yy"))
                    myform.MSHFlexGrid1.set_TextMatrix(I, 2, rs.Fields("Party").Value.ToString)
                    myform.MSHFlexGrid1.set_TextMatrix(I, 3, rs.Fields("Add1").Value.ToString)
                    If rs.Fields("City").Value.ToString <> "" Then
                        myform.MSHFlexGrid1.set_TextMatrix(I, 4, rs.Fields("City").Value.ToString)
                    End If

                    myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(rs.Fields("Gross").Value, "########0.00"))

                    ' An Invtype of 1 is shown as CASH, and every other value, including a blank
                    ' one, is shown as CREDIT.
                    If rs.Fields("Invtype").Value = 1 Then
                        myform.MSHFlexGrid1.set_TextMatrix(I, 6, "CASH")

                        Pd = Val(Pd) + 1
                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(I, 6, "CREDIT")

                        Dg = Val(Dg) + 1
                    End If

                    ' The header amounts repeat on every line of a quotation because of the join,
                    ' so they are read only here, once per quotation. Summing them per line would
                    ' multiply them by the line count. Blank values count as 0.
                    If rs.Fields("total").Value.ToString <> "" Then

                        Dr = rs.Fields("total").Value
                    Else
                        Dr = 0
                    End If

                    If rs.Fields("Prodtax").Value.ToString <> "" Then

                        Du = rs.Fields("Prodtax").Value
                    Else
                        Du = 0
                    End If

                    If rs.Fields("Freight").Value.ToString <> "" Then

                        Dt = rs.Fields("Freight").Value
                    Else
                        Dt = 0
                    End If

                    ' The query supplies OtherAdj as the constant '0.00', so Ds and the OTHER
                    ' ADJUSTMENT total stay 0.
                    If rs.Fields("OtherAdj").Value.ToString <> "" Then

                        Ds = rs.Fields("OtherAdj").Value
                    Else
                        Ds = 0
                    End If

                    If rs.Fields("CashDis").Value.ToString <> "" Then

                        Dcd = rs.Fields("CashDis").Value
                    Else
                        Dcd = 0
                    End If

                    If rs.Fields("Rnd").Value.ToString <> "" Then

                        Dq = rs.Fields("Rnd").Value
                    Else
                        Dq = 0
                    End If

                    If rs.Fields("Gross").Value.ToString <> "" Then

                        De = rs.Fields("Gross").Value
                    Else
                        De = 0
                    End If

                    ' These are the grand totals for the summary block: total, cash discount, tax,
                    ' other adjustment, rounding and gross. Each quotation adds its figures once.
                    ' For example, two quotations totalling 1200.50 and 799.50 give a TOTAL AMT of
                    ' 2000.00.
                    Dd = Val(Dd) + Val(Dr)
                    Dc = Val(Dc) + Val(Dcd)
                    Db = Val(Db) + Val(Du)
                    Da = Val(Da) + Val(Dt)
                    Dev = Val(Dev) + Val(Ds)
                    Dn = Val(Dn) + Val(Dq)
                    Dm = Val(Dm) + Val(De)

                    ' Resetting Dl makes the first product of each new quotation count toward
                    ' N.PROD.
                    r = ""

                    Dl = ""
                    ' Dcx counts distinct quotations and is printed as NO OF BILLS.
                    Dcx = Dcx + 1


                    Tv = rs.Fields("Invno1").Value.ToString & "1"
                    Ftv = StrReverse(Tv)
                    Ftv = Val(Ftv)

                    Te = Len(Ftv)
                    Te1 = Left(Tv, Te)
                    Ftv = StrReverse(Ftv)
                    Ftv = Left(Ftv, Te - 1)

                    If Te1 <> Dp Then
                        If Ec > 0 Then
                            If Dk = "" Then
                                Dk = Dw
                            Else

                                Dk = Dk & "," & Dw
                            End If

                        End If
                        Dw = rs.Fields("Invno1").Value.ToString
                        Dv = Ftv + 1
                        DX = rs.Fields("Invno1").Value.ToString

                        Ec = Ec + 1
                    Else
                        If Val(Ftv) = Val(Dv) Then
                            Dw = DX & " To " & rs.Fields("Invno1").Value.ToString

                            Dv = Ftv + 1
                        Else
                            If Dk = "" Then
                                Dk = Dw
                            Else

                                Dk = Dk & "," & Dw
                            End If

                            Dw = rs.Fields("Invno1").Value.ToString

                            Dv = Ftv + 1
                            DX = rs.Fields("Invno1").Value.ToString

                        End If

                    End If
                    Dp = Te1
                End If

                If JK_ReSetProgressbar("Quotation Van Loading Report ", "Preparing...", 0, 0, "", -1) = True Then GoTo CloseCon
                ' Dcv holds the current prefixed number, so the next record starts a new grid row
                ' only when it belongs to a different quotation.
                Dcv = rs.Fields("Invno").Value.ToString
                If rs.Fields("Product").Value.ToString <> "" Then

                    r = rs.Fields("Product").Value.ToString
                Else
                    r = ""
                End If

                If rs.Fields("Qty").Value.ToString <> "" Then

                    Dy = rs.Fields("Qty").Value
                Else
                    Dy = 0
                End If

                If rs.Fields("Weight").Value.ToString <> "" Then

                    Dz = rs.Fields("Weight").Value
                Else
                    Dz = 0
                End If

                ' N.PROD rises only when the product name differs from the previous line's. Two
                ' adjacent lines of the same product count once, but the same product separated by
                ' another line counts twice. A line with a blank product name after the reset
                ' counts zero.
                If r <> Dl Then
                    myform.MSHFlexGrid1.set_TextMatrix(I, 7, Val(myform.MSHFlexGrid1.get_TextMatrix(I, 7)) + 1)

                End If

                ' Line weight is quantity times unit weight, added to what the row's cell already
                ' holds. For example, 10 × 0.5 added to 2.50 gives 7.50. The cell is re-read with
                ' Val each time, so it must stay numeric text.
                TVb = Val(Dy) * Val(Dz)
                myform.MSHFlexGrid1.set_TextMatrix(I, 8, Val(myform.MSHFlexGrid1.get_TextMatrix(I, 8)) + Val(TVb))
                myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(myform.MSHFlexGrid1.get_TextMatrix(I, 8)), "########0.00"))

                If rs.Fields("Product").Value.ToString <> "" Then
                    Dl = rs.Fields("Product").Value
                Else
                    Dl = ""
                End If
                If rs.Fields("Scheme").Value.ToString <> "" Then
                    W = rs.Fields("Scheme").Value
                Else
                    W = ""
                End If
                If rs.Fields("Dis").Value.ToString <> "" Then

                    Df = rs.Fields("Dis").Value
                Else
                    Df = 0
                End If

                If rs.Fields("Amount").Value.ToString <> "" Then

                    Dh = rs.Fields("Amount").Value
                Else
                    Dh = 0
                End If

                DisValue = 0
                DisValue1 = 0

                ' A scheme such as "10+5" gives two cascading percentages. With Amount 1000, DIS1
                ' is 10% of 1000 = 100 and DIS2 is 5% of 900 = 45. Each value is rounded to two
                ' places through Format. A part that Val reads as 0 or less is skipped. Without a
                ' scheme, the line's stored discount becomes DIS1 and DIS2 stays 0.
                If LTrim(RTrim(W)) <> "" Then
                    spcdisval = Split(W, "+")
                    If Val(spcdisval(0)) > 0 Then
                        DisValue = Val(Dh) * Val(spcdisval(0)) / 100
                        DisValue = Format(Val(DisValue), "########0.00")
                    End If
                    If UBound(spcdisval) >= 1 Then 'Secondary
                        If Val(spcdisval(1)) > 0 Then
                            DiamountwithP = Val(Dh) - Val(DisValue)
                            DisValue1 = Val(DiamountwithP) * Val(spcdisval(1)) / 100
                            DisValue1 = Format(Val(DisValue1), "########0.00")
                        End If
                    End If
                Else
                    DisValue = Df
                End If

                ' Df1 and Dg1 collect DIS1 and DIS2 across every line of every quotation for the
                ' DISC and DISC2 summary rows.
                Df1 = Val(Df1) + Val(DisValue)
                Dg1 = Val(Dg1) + Val(DisValue1)
                myform.MSHFlexGrid1.set_TextMatrix(I, 9, Format(Val(myform.MSHFlexGrid1.get_TextMatrix(I, 9)) + Val(DisValue), "#######0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(I, 10, Format(Val(myform.MSHFlexGrid1.get_TextMatrix(I, 10)) + Val(DisValue1), "######0.00"))

                ' DISC adds the stored line discount on every line, whether or not a scheme string
                ' was applied above.
                myform.MSHFlexGrid1.set_TextMatrix(I, 11, Format(Val(myform.MSHFlexGrid1.get_TextMatrix(I, 11)) + Val(rs.Fields("Dis").Value), "######0.00"))

                ' After the last record, Tf holds the final bare number, closing the range written
                ' into the TOTAL BILLS row.
                Tf = rs.Fields("Invno1").Value.ToString
                rs.MoveNext()
            Loop

            ' The first recordset is closed and released before the variable is reused for the
            ' product summary.
            If IsNothing(rs) = False Then
                If rs.State = 1 Then rs.Close()
                rs = Nothing
            End If

            If JK_ReSetProgressbar("Quotation Van Loading Report ", "Preparing...", 0, 0, "", -1) = True Then GoTo CloseCon

            If Dk = "" Then
                Dk = Dw
            Else
                Dk = Dk & "," & Dw
            End If

            ' The range uses the bare numbers without the P_RTYPE prefix, so for example "101 To
            ' 115".
            myform.MSHFlexGrid1.set_TextMatrix(Ef, 2, Tg & " To " & Tf)

            ' Each summary row puts a bold caption in column 0 and its value in column 2,
            ' formatted to two decimals.
            I = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            myform.MSHFlexGrid1.Row = I
            myform.MSHFlexGrid1.Col = 0
            myform.MSHFlexGrid1.Cellfontbold = True
            myform.MSHFlexGrid1.set_TextMatrix(I, 0, "NO OF BILLS")
            myform.MSHFlexGrid1.Row = I
            myform.MSHFlexGrid1.Col = 2
            myform.MSHFlexGrid1.Cellfontbold = True
            myform.MSHFlexGrid1.set_TextMatrix(I, 2, Val(Dcx))

            I = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            myform.MSHFlexGrid1.Row = I
            myform.MSHFlexGrid1.Col = 0
            myform.MSHFlexGrid1.Cellfontbold = True
            myform.MSHFlexGrid1.set_TextMatrix(I, 0, "TOTAL AMT")
            myform.MSHFlexGrid1.set_TextMatrix(I, 2, Format(Val(Dd), "########0.00"))

            I = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            myform.MSHFlexGrid1.Row = I
            myform.MSHFlexGrid1.Col = 0
            myform.MSHFlexGrid1.Cellfontbold = True
            myform.MSHFlexGrid1.set_TextMatrix(I, 0, "DISC")
            myform.MSHFlexGrid1.set_TextMatrix(I, 2, Format(Val(Df1), "########0.00"))

            I = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            myform.MSHFlexGrid1.Row = I
            myform.MSHFlexGrid1.Col = 0
            myform.MSHFlexGrid1.Cellfontbold = True
            myform.MSHFlexGrid1.set_TextMatrix(I, 0, "DISC2")
            myform.MSHFlexGrid1.set_TextMatrix(I, 2, Format(Val(Dg1), "########0.00"))

            I = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            myform.MSHFlexGrid1.Row = I
            myform.MSHFlexGrid1.Col = 0
            myform.MSHFlexGrid1.Cellfontbold = True
            myform.MSHFlexGrid1.set_TextMatrix(I, 0, "CASH DISC")
            myform.MSHFlexGrid1.set_TextMatrix(I, 2, Format(Val(Dc), "########0.00"))

            I = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            myform.MSHFlexGrid1.Row = I
            myform.MSHFlexGrid1.Col = 0
            myform.MSHFlexGrid1.Cellfontbold = True
            myform.MSHFlexGrid1.set_TextMatrix(I, 0, "TAX")
            myform.MSHFlexGrid1.set_TextMatrix(I, 2, Format(Val(Db), "########0.00"))

            I = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            myform.MSHFlexGrid1.Row = I
            myform.MSHFlexGrid1.Col = 0
            myform.MSHFlexGrid1.Cellfontbold = True
            myform.MSHFlexGrid1.set_TextMatrix(I, 0, "OTHER ADJUSTMENT")
            myform.MSHFlexGrid1.set_TextMatrix(I, 2, Format(Val(Dev), "########0.00"))

            I = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            myform.MSHFlexGrid1.Row = I
            myform.MSHFlexGrid1.Col = 0
            myform.MSHFlexGrid1.Cellfontbold = True
            myform.MSHFlexGrid1.set_TextMatrix(I, 0, "ROUNDEDOFF")
            myform.MSHFlexGrid1.set_TextMatrix(I, 2, Format(Val(Dn), "########0.00"))

            I = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            myform.MSHFlexGrid1.Row = I
            myform.MSHFlexGrid1.Col = 0
            myform.MSHFlexGrid1.Cellfontbold = True
            myform.MSHFlexGrid1.set_TextMatrix(I, 0, "GROSS")
            myform.MSHFlexGrid1.Row = I
            myform.MSHFlexGrid1.Col = 2
            myform.MSHFlexGrid1.Cellfontbold = True
            myform.MSHFlexGrid1.set_TextMatrix(I, 2, Format(Val(Dm), "########0.00"))
            ' This blank row separates the totals from the product section.
            I = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

            If JK_ReSetProgressbar("Quotation Van Loading Report ", "Preparing...", 0, 0, "", -1) = True Then GoTo CloseCon

            rs = Nothing
            rs = New ADODB.Recordset
            ' Lines are grouped per product, MRP, case size, weight and company, so one product
            ' sold at two MRPs appears twice. Inner joins are used here, unlike the first query's
            ' left joins, so a line whose salesman, product or company is missing is left out of
            ' this section. Rows are ordered by company name, then product.
            rs.Open("SELECT product.pname As Product, QuotationDetail.mrp As Mrp, Sum(QuotationDetail.quantity) AS Qty, Sum(QuotationDetail.freequantity) AS Free, Sum(QuotationDetail.repqty) AS Rpl, product.noofcase As Ncases, product.Weight As Weight, Sum(QuotationDetail.NetAmount) AS NetAmt,Party_1.Pname As Company FROM (((quotation INNER JOIN QuotationDetail ON quotation.invno = QuotationDetail.invno) INNER JOIN party ON quotation.salespersonno = party.pcode) INNER JOIN product ON QuotationDetail.pno1 = product.pno1) INNER JOIN Party As party_1 On Product.Company = Party_1.Pcode Where quotation.Invno In (" & P_SALEINVNO & ") GROUP BY product.pname, QuotationDetail.mrp, product.noofcase, product.Weight,Party_1.Pname Order By Party_1.Pname,Product.Pname", con, ADODB.CursorTypeEnum.adOpenStatic)

            Ea = 0
            Ea = rs.RecordCount
            If Ea > 0 Then
                If JK_ReSetProgressbar("Quotation Van Loading Report ", "Preparing...", 0, 0, "", -1) = True Then GoTo CloseCon

                Eb = 5
                Dcx = 0
                Dcs = 0

                Dcases = 0
                Dpc = 0

                ' This header row reuses the grid's columns with new captions: MRP in column 2 and
                ' the quantities from column 5 onward.
                I = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                myform.MSHFlexGrid1.set_TextMatrix(I, 0, "PRODUCT NAME")
                myform.MSHFlexGrid1.set_TextMatrix(I, 2, "MRP")
                myform.MSHFlexGrid1.set_TextMatrix(I, 5, "QTY")
                myform.MSHFlexGrid1.set_TextMatrix(I, 6, "RPL")
                myform.MSHFlexGrid1.set_TextMatrix(I, 7, "FREE")
                myform.MSHFlexGrid1.set_TextMatrix(I, 8, "WEIGHT")
                myform.MSHFlexGrid1.set_TextMatrix(I, 9, "CASES")
                myform.MSHFlexGrid1.set_TextMatrix(I, 10, "ISSUE(Q)")
                myform.MSHFlexGrid1.set_TextMatrix(I, 11, "NET AMT")

                myform.MSHFlexGrid1.FillStyle = Oi

                myform.MSHFlexGrid1.Row = I
                myform.MSHFlexGrid1.Col = 0
                myform.MSHFlexGrid1.RowSel = I
                myform.MSHFlexGrid1.ColSel = myform.MSHFlexGrid1.get_Cols() - 1
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.CellBackColor = Color.LightGray

                myform.MSHFlexGrid1.FillStyle = Oii
                ' Each captioned column of the header row is then formatted again one cell at a
                ' time.
                myform.MSHFlexGrid1.Col = 2
                myform.MSHFlexGrid1.RowSel = I
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.Cellbackcolor = Color.LightGray

                myform.MSHFlexGrid1.Col = 5
                myform.MSHFlexGrid1.RowSel = I
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.Cellbackcolor = Color.LightGray

                myform.MSHFlexGrid1.Col = 6
                myform.MSHFlexGrid1.RowSel = I
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.Cellbackcolor = Color.LightGray

                myform.MSHFlexGrid1.Col = 7
                myform.MSHFlexGrid1.RowSel = I
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.Cellbackcolor = Color.LightGray

                myform.MSHFlexGrid1.Col = 8
                myform.MSHFlexGrid1.RowSel = I
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.Cellbackcolor = Color.LightGray

                myform.MSHFlexGrid1.Col = 9
                myform.MSHFlexGrid1.RowSel = I
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.Cellbackcolor = Color.LightGray

                myform.MSHFlexGrid1.Col = 10
                myform.MSHFlexGrid1.RowSel = I
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.Cellbackcolor = Color.LightGray

                myform.MSHFlexGrid1.Col = 11
                myform.MSHFlexGrid1.RowSel = I
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.Cellbackcolor = Color.LightGray
                Dcx = 0
                Dcs = 0

                I = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                ' Product rows follow directly under this bold, underlined caption.
                myform.MSHFlexGrid1.set_TextMatrix(I, 0, "Quotation Detail : ")

                myform.MSHFlexGrid1.Row = I
                myform.MSHFlexGrid1.Col = 0
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.CellFontunderline = True

                Do While Not rs.EOF
                    If JK_ReSetProgressbar("Quotation Van Loading Report ", "Preparing...", 0, 0, "", -1) = True Then GoTo CloseCon
                    I = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                    ' Ncase is the number of units per case, and Dz the unit weight. Blank values
                    ' become 0.
                    If rs.Fields("Ncases").Value.ToString <> "" Then

                        Ncase = rs.Fields("NCases").Value
                    Else
                        Ncase = 0
                    End If

                    If rs.Fields("Weight").Value.ToString <> "" Then

                        Dz = rs.Fields("Weight").Value
                    Else
                        Dz = 0
                    End If

                    myform.MSHFlexGrid1.set_TextMatrix(I, 0, rs.Fields("Product").Value.ToString)

                    myform.MSHFlexGrid1.set_TextMatrix(I, 2, Format(rs.Fields("Mrp").Value, "########0.00"))

                    ' Formatting to "0.0###" and then applying Val rounds to four decimals and
                    ' drops a bare ".0", so 12 shows as 12 and 12.25 as 12.25. The same two steps
                    ' are applied to FREE and RPL.
                    myform.MSHFlexGrid1.set_TextMatrix(I, 5, Format(rs.Fields("Qty").Value, "########0.0###"))
                    myform.MSHFlexGrid1.set_TextMatrix(I, 5, Val(myform.MSHFlexGrid1.get_TextMatrix(I, 5)))

                    myform.MSHFlexGrid1.set_TextMatrix(I, 7, Format(rs.Fields("Free").Value, "########0.0###"))
                    myform.MSHFlexGrid1.set_TextMatrix(I, 7, Val(myform.MSHFlexGrid1.get_TextMatrix(I, 7)))

                    myform.MSHFlexGrid1.set_TextMatrix(I, 6, Format(rs.Fields("Rpl").Value, "########0.0###"))
                    myform.MSHFlexGrid1.set_TextMatrix(I, 6, Val(myform.MSHFlexGrid1.get_TextMatrix(I, 6)))

                    ' ISSUE(Q) is quantity plus replacement plus free. For example, 10 + 2 + 1
                    ' gives 13, and that total drives both CASES and WEIGHT.
                    myform.MSHFlexGrid1.set_TextMatrix(I, 10, Val(myform.MSHFlexGrid1.get_TextMatrix(I, 5)) + Val(myform.MSHFlexGrid1.get_TextMatrix(I, 6)) + Val(myform.MSHFlexGrid1.get_TextMatrix(I, 7)))

                    myform.MSHFlexGrid1.set_TextMatrix(I, 10, Format(Val(myform.MSHFlexGrid1.get_TextMatrix(I, 10)), "########0.0###"))
                    myform.MSHFlexGrid1.set_TextMatrix(I, 10, Val(myform.MSHFlexGrid1.get_TextMatrix(I, 10)))

                    ' CASES shows whole cases, then a hyphen and the loose units when any remain.
                    ' With 13 issued and 6 per case, 13/6 truncates to 2 and 13 Mod 6 leaves 1, so
                    ' the cell reads "2-1"; 12 issued would read "2". A case size or issue of 0
                    ' shows 0.
                    If Val(Ncase) > 0 And Val(myform.MSHFlexGrid1.get_TextMatrix(I, 10)) > 0 Then
                        Dev1 = Val(myform.MSHFlexGrid1.get_TextMatrix(I, 10)) / Val(Ncase)

                        Dev1 = Fix(Val(Dev1))


                        Dpct = Val(myform.MSHFlexGrid1.get_TextMatrix(I, 10)) Mod Val(Ncase)


                        Dpct = Fix(Val(Dpct))

                        If Val(Dpct) > 0 Then
                            myform.MSHFlexGrid1.set_TextMatrix(I, 9, Val(Dev1) & "-" & Val(Dpct))
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(I, 9, Val(Dev1))
                        End If

                        ' Whole cases and loose units are totalled separately and never converted
                        ' into each other. Rows of 2-4 and 1-3 therefore total 3-7.
                        Dcases = Dcases + Val(Dev1)
                        Dpc = Dpc + Val(Dpct)

                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(I, 9, 0)
                    End If


                    ' Weight is the full issue quantity times the unit weight, rounded to two
                    ' decimals with trailing zeros then removed by Val.
                    myform.MSHFlexGrid1.set_TextMatrix(I, 8, Val(myform.MSHFlexGrid1.get_TextMatrix(I, 10)) * Val(Dz))

                    myform.MSHFlexGrid1.set_TextMatrix(I, 8, Format(Val(myform.MSHFlexGrid1.get_TextMatrix(I, 8)), "########0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(I, 8, Val(myform.MSHFlexGrid1.get_TextMatrix(I, 8)))

                    myform.MSHFlexGrid1.set_TextMatrix(I, 11, Format(rs.Fields("NetAmt").Value, "########0.00"))

                    Dcx = Dcx + 1
                    ' Dcs counts grouped product rows, not distinct products, because the grouping
                    ' also splits by MRP and company.
                    Dcs = Dcs + 1  'No of items in quotationdetail
                    rs.MoveNext()
                Loop

                ' The extra blank row before the footer is added only when more than one product
                ' row was written.
                If Dcs > 1 Then

                    I = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                End If

                I = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                myform.MSHFlexGrid1.Row = I
                myform.MSHFlexGrid1.Col = 0
                myform.MSHFlexGrid1.Cellfontbold = True
                ' The item count is shown in column 0, and the case total in CASES is always
                ' written as "cases-loose", even when the loose part is 0.
                myform.MSHFlexGrid1.set_TextMatrix(I, 0, "No Of Items : " & Val(Dcs))

                myform.MSHFlexGrid1.Row = I
                myform.MSHFlexGrid1.Col = 9
                myform.MSHFlexGrid1.Cellfontbold = True
                myform.MSHFlexGrid1.set_TextMatrix(I, 9, Val(Dcases) & "-" & Val(Dpc))
            End If
            ' The product recordset is closed here whether or not it returned rows, leaving
            ' CloseCon nothing further to do with it.
            If IsNothing(rs) = False Then
                If rs.State = 1 Then rs.Close()
                rs = Nothing
            End If
            I = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        End If
        If myform.MSHFlexGrid1.Rows = 1 Then
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        End If

        ' The header row is marked fixed again, and the grid's current cell is moved to the first
        ' body cell before the form is shown.
        myform.MSHFlexGrid1.FixedRows = 1
        myform.MSHFlexGrid1.Row = 1
        myform.MSHFlexGrid1.Col = 0
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        ' The caption's date range comes from cdt1 and cdt2, not from the selected quotations' own
        ' dates.
        myform.Label3.Text = "Quotation Van Loading Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        myform.Text = "|| Quotation Van Loading Report||"

        ' The progress bar is closed only on this path, after the form has been shown.
        myform.Show()
        JK_CloseProgressbar()

        ' The log entry records the form caption and the first 200 characters of the label text.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)

        ' Because myform was passed ByVal, this clears only the local reference, and the form
        ' shown above stays open.
        myform = Nothing
' Both the normal path and every cancel jump arrive here. A State of 1 means open, so only an open
' recordset or connection is closed before being released.
CloseCon:
        If IsNothing(rs) = False Then
            If rs.State = 1 Then rs.Close()
            rs = Nothing
        End If
        If con.State = 1 Then con.Close()
        con = Nothing
    End Sub
End Class
