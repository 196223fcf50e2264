Option Strict Off
Option Explicit On

Imports ADODB
Partial Public Class PmsRenrevia4
    ''' <summary>
    ''' Returns "qty::amount": the opening stock of all products at the start of onDate (opening
    ''' stock plus every movement from the company's first day to the day before, as
    ''' ReturnOpeningStock counts it), valued per product at the stock column named by rateField
    ''' (purchaserate, salerate, traderate, instrate, netrate or mrp) of its last stock row.
    ''' </summary>
    Public Function RG_GetStockDayWise(ByVal constring As String, ByVal rateField As String, ByVal onDate As Date) As String
        On Error Resume Next
        Dim o As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        Dim rs As New ADODB.Recordset
        Dim qty As Double, amt As Double, pq As Double
        cn.Open(constring)
        rs.Open("select product.pno1, last(stock." & rateField & ") as rt from product left join stock on stock.pno1=product.pno1 group by product.pno1", cn, ADODB.CursorTypeEnum.adOpenStatic)
        Do While Not rs.EOF
            pq = Val(ReturnOpeningStock(rs.Fields("pno1").Value, onDate, constring) & "")
            qty = qty + pq
            amt = amt + pq * Val(rs.Fields("rt").Value & "")
            rs.MoveNext()
        Loop
        rs.Close()
        cn.Close()
        Return Format(qty, "#########0.00") & "::" & Format(amt, "#########0.00")
    End Function
End Class
