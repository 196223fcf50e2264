' Computes a party account's balance over a date range from an Access-style database through
' ADODB. The function opens or borrows a connection and reads the party's opening balance and the
' company's year start. It then returns either that opening balance alone, or the result of four
' UNION ALL aggregate queries over sales, purchase and ledger detail tables, each summed row by
' row into its own total. On each return path the connection is closed if it is open, and the full
' path combines the four totals with the opening into a two-decimal string.
#Region "Imports"
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.CrystalReports.Engine
Imports ADODB
Imports Scripting
Imports System.Data.OleDb
Imports Microsoft.VisualBasic.Compatibility
Imports Microsoft.VisualBasic
Imports System.data.SqlClient
Imports System.Drawing.Printing
Imports System
Imports Microsoft.Win32
Imports WIA
Imports excel = Microsoft.Office.Interop.Excel
#End Region

Partial Public Class PmsRenrevia4


    ''' <summary>
    ''' Has no declared return type, so it returns a number or a string. It returns 0 for an unknown
    ''' party code, the raw opening balance when the year starts after cdtt2, and otherwise the
    ''' formatted balance. A non-empty constring takes precedence over Con.
    ''' </summary>
    Function ReturnRoundBalance_p(ByVal acc As Integer, ByVal cdtt As Date, ByVal cdtt2 As Date, Optional ByVal Con As ADODB.Connection = Nothing, Optional ByVal constring As String = "")
        ' A failed open or query raises its error to the caller, so no balance missing those
        ' totals is returned in its place. A missing company row or a NULL opening is skipped.
        On Error GoTo 0
        Dim ferr As New clsPmsErrorLog
        Dim kf, kt As Date
        Dim mf1, mf2, mf3, mt1, rb As Double
        Dim tcon As New ADODB.Connection
        ' When constring is empty, tcon is the caller's Con object itself, so the Close calls
        ' below close that same connection.
        If (constring <> "") Then
            tcon.Open(constring)
        Else
            tcon = Con
        End If
        Dim sq1, tq1, rq1, cq1, sq2, mf11, ki1 As String, mbal1 As Double
        Dim sr, tms3, tms As ADODB.Recordset
        sr = New ADODB.Recordset
        tms3 = New ADODB.Recordset
        tms = New ADODB.Recordset
        rb = 0
        mf1 = 0
        mbal1 = 0
        ' acc is concatenated into the text as a number. The party row supplies the opening debit
        ' and credit that start the balance.
        mf11 = "Select * from party where pcode =" & acc & ""
        tms = Nothing
        tms = New ADODB.Recordset
        ' A static cursor makes RecordCount an actual count, so the zero test below is meaningful.
        tms.Open(mf11, tcon, ADODB.CursorTypeEnum.adOpenStatic)
        If tms.RecordCount = 0 Then
            If tcon.State = 1 Then
                tcon.Close()
                tcon = Nothing
            End If
            ReturnRoundBalance_p = 0
            Exit Function
        End If
        tms3 = Nothing
        tms3 = New ADODB.Recordset
        tms3.Open("Select * from company", tcon, ADODB.CursorTypeEnum.adOpenStatic)
        kt = cdtt2
        On Error Resume Next
        ' If company has no row, kf stays at the Date default. That is never later than cdtt2, so
        ' the full calculation below runs.
        kf = tms3("yearfrom").Value
        ' A NULL opening makes this subtraction raise, so mbal1 stays 0 and the balance starts
        ' from nothing.
        mbal1 = tms("dropening").Value - tms("cropening").Value
        kt = cdtt2
        kf = tms3("yearfrom").Value
        On Error GoTo 0
        ' When the year begins after the end date, no movements are counted and the opening
        ' balance is returned as a plain number, without formatting.
        If kf > cdtt2 Then
            If tcon.State = 1 Then
                tcon.Close()
                tcon = Nothing
            End If
            rb = mbal1
            ReturnRoundBalance_p = rb
        Else
            ' From here the window is cdtt to cdtt2, with both ends inclusive under BETWEEN.
            ' yearfrom served only for the check above.
            kf = cdtt
            ' Only account 8 is given a column name. That column is summed in every sales and
            ' purchase table below.
            If acc = 8 Then
                ki1 = "roundedoff"
            End If
            ' Each date is written as a #mm-dd-yyyy# literal for Access, whatever the culture.
            sq1 = "Select sum(sale." & ki1 & ") As billtot from  sale where invdate between #" & Format(kf, "MM-dd-yyyy") & "# And #" & Format(kt, "MM-dd-yyyy") & "# "
            tq1 = "Select sum(transferout." & ki1 & ") As billtot from  transferout where invdate between #" & Format(kf, "MM-dd-yyyy") & "# And #" & Format(kt, "MM-dd-yyyy") & "# And postinginaccount = True"
            rq1 = "Select sum(wholesale." & ki1 & ") As billtot from  wholesale where invdate between #" & Format(kf, "MM-dd-yyyy") & "# And #" & Format(kt, "MM-dd-yyyy") & "#"
            cq1 = "Select sum(debit." & ki1 & ") As billtot from  debit where creditdate between #" & Format(kf, "MM-dd-yyyy") & "# And #" & Format(kt, "MM-dd-yyyy") & "# And postinginaccount = True"
            ' UNION ALL keeps one row per table even when two totals are equal. Plain UNION would
            ' merge such rows and count the amount once.
            mf11 = sq1 & " UNION ALL " & tq1 & " UNION ALL " & rq1 & " UNION ALL " & cq1
            sr = Nothing
            sr = New ADODB.Recordset
            sr.Open(mf11, tcon, ADODB.CursorTypeEnum.adOpenStatic)
            ' Each row is one table's SUM, covering sale, posted transferout, wholesale and posted
            ' debit. A table with no rows in range yields NULL, which adds nothing to mf1.
            If sr.RecordCount > 0 Then
                sr.MoveFirst()
                While sr.EOF = False
                    If IsDBNull(sr("billtot").Value) = False Then
                        mf1 = mf1 + sr("billtot").Value
                    Else
                        mf1 = mf1 + 0
                    End If
                    sr.MoveNext()
                End While
            End If
            If IsNothing(sr) = False Then
                If sr.State = 1 Then
                    sr.Close()
                End If
                sr = Nothing
            End If


            ' mf2 gathers the inward side: purchase, posted transferin and posted credit. Each is
            ' filtered on its own date column.
            sq1 = "Select sum(purchase." & ki1 & ") As billtot from  purchase where sdate between #" & Format(kf, "MM-dd-yyyy") & "# And #" & Format(kt, "MM-dd-yyyy") & "# "
            tq1 = "Select sum(transferin." & ki1 & ") As billtot from  transferin where sdate between #" & Format(kf, "MM-dd-yyyy") & "# And #" & Format(kt, "MM-dd-yyyy") & "# And postinginaccount = True"
            rq1 = "Select sum(credit." & ki1 & ") As billtot from  credit where creditdate between #" & Format(kf, "MM-dd-yyyy") & "# And #" & Format(kt, "MM-dd-yyyy") & "# And postinginaccount = True"
            mf11 = sq1 & " UNION ALL " & tq1 & " UNION ALL " & rq1

            sr = Nothing
            sr = New ADODB.Recordset

            sr.Open(mf11, tcon, ADODB.CursorTypeEnum.adOpenStatic)
            If sr.RecordCount > 0 Then
                sr.MoveFirst()
                While sr.EOF = False
                    If IsDBNull(sr("billtot").Value) = False Then
                        mf2 = mf2 + sr("billtot").Value
                    Else
                        mf2 = mf2 + 0
                    End If
                    sr.MoveNext()
                End While
            End If
            If IsNothing(sr) = False Then
                If sr.State = 1 Then
                    sr.Close()
                End If
                sr = Nothing
            End If
            ' mf3 adds this party's credit amounts from five detail tables. Four are dated through
            ' their header table's mdate; footerdetail is dated through its own mdate.
            sq1 = "Select sum(moneydetail.cramount) As mf1 from  (moneydetail left join [money] On money.mno=moneydetail.mno) where money.mdate between #" & Format(kf, "MM-dd-yyyy") & "# And #" & Format(kt, "MM-dd-yyyy") & "# And moneydetail.pcode = " & LTrim(Str(acc)) & ""
            tq1 = "Select sum(voucherdetail.cramount) As mf1 from(voucherdetail left join voucher On voucher.mno=voucherdetail.mno) where voucher.mdate between #" & Format(kf, "MM-dd-yyyy") & "# And #" & Format(kt, "MM-dd-yyyy") & "# And voucherdetail.pcode = " & LTrim(Str(acc)) & ""
            rq1 = "Select sum(journaldetail.cramount) As mf1 from  (journaldetail left join journal On journal.mno=journaldetail.mno)where journal.mdate between #" & Format(kf, "MM-dd-yyyy") & "# And #" & Format(kt, "MM-dd-yyyy") & "# And journaldetail.pcode = " & LTrim(Str(acc)) & ""
            cq1 = "Select sum(mjournaldetail.cramount) As mf1 from  (mjournaldetail left join mjournal On mjournaldetail.mno=mjournal.mno)where mjournal.mdate between #" & Format(kf, "MM-dd-yyyy") & "# And #" & Format(kt, "MM-dd-yyyy") & "# And mjournaldetail.pcode = " & LTrim(Str(acc)) & ""
            sq2 = "Select sum(footerdetail.cramount) As mf1 from  footerdetail  where mdate between #" & Format(kf, "MM-dd-yyyy") & "# And #" & Format(kt, "MM-dd-yyyy") & "# And pcode = " & LTrim(Str(acc)) & ""
            mf11 = sq1 & " UNION ALL " & tq1 & " UNION ALL " & rq1 & " UNION ALL " & cq1 & " UNION ALL " & sq2
            sr = Nothing
            sr = New ADODB.Recordset
            sr.Open(mf11, tcon, ADODB.CursorTypeEnum.adOpenStatic)
            If sr.RecordCount > 0 Then
                sr.MoveFirst()
                While sr.EOF = False
                    If IsDBNull(sr("mf1").Value) = False Then
                        mf3 = mf3 + sr("mf1").Value
                    Else
                        mf3 = mf3 + 0
                    End If
                    sr.MoveNext()
                End While
            End If
            If IsNothing(sr) = False Then
                If sr.State = 1 Then
                    sr.Close()
                End If
                sr = Nothing
            End If
            ' mt1 adds this party's debit amounts from the same five tables. The money branch is
            ' dated through moneydetail.mdate, while the others use their header's mdate.
            sq1 = "Select sum(mjournaldetail.dramount) As mt1 from  (mjournaldetail left join mjournal On mjournaldetail.mno=mjournal.mno)where mjournal.mdate between #" & Format(kf, "MM-dd-yyyy") & "# And #" & Format(kt, "MM-dd-yyyy") & "# And mjournaldetail.pcode = " & LTrim(Str(acc)) & ""
            tq1 = "Select sum(moneydetail.dramount) As mt1 from ( moneydetail left join [money] On money.mno=moneydetail.mno)where moneydetail.mdate between #" & Format(kf, "MM-dd-yyyy") & "# And #" & Format(kt, "MM-dd-yyyy") & "# And moneydetail.pcode = " & LTrim(Str(acc)) & ""
            rq1 = "Select sum(voucherdetail.dramount) As mt1 from  (voucherdetail left join voucher On voucher.mno=voucherdetail.mno) where voucher.mdate between #" & Format(kf, "MM-dd-yyyy") & "# And #" & Format(kt, "MM-dd-yyyy") & "# And voucherdetail.pcode = " & LTrim(Str(acc)) & ""
            cq1 = "Select sum(journaldetail.dramount) As mt1 from  (journaldetail left join journal On journal.mno=journaldetail.mno)where journal.mdate between #" & Format(kf, "MM-dd-yyyy") & "# And #" & Format(kt, "MM-dd-yyyy") & "# And journaldetail.pcode = " & LTrim(Str(acc)) & ""
            sq2 = "Select sum(footerdetail.dramount) As mt1 from  footerdetail  where mdate between #" & Format(kf, "MM-dd-yyyy") & "# And #" & Format(kt, "MM-dd-yyyy") & "# And pcode = " & LTrim(Str(acc)) & ""
            mf11 = sq1 & " UNION ALL " & tq1 & " UNION ALL " & rq1 & " UNION ALL " & cq1 & " UNION ALL " & sq2
            sr = Nothing
            sr = New ADODB.Recordset
            sr.Open(mf11, tcon, ADODB.CursorTypeEnum.adOpenStatic)

            If sr.RecordCount > 0 Then
                sr.MoveFirst()
                While sr.EOF = False
                    If IsDBNull(sr("mt1").Value) = False Then
                        mt1 = mt1 + sr("mt1").Value
                    Else
                        mt1 = mt1 + 0
                    End If
                    sr.MoveNext()
                End While
            End If
            If IsNothing(sr) = False Then
                If sr.State = 1 Then
                    sr.Close()
                End If
                sr = Nothing
            End If

            ' Closed only after all four recordsets are done, since every query shares this
            ' connection.
            If tcon.State = 1 Then
                tcon.Close()
                tcon = Nothing
            End If
            ' Debits, inward documents and the opening add, while credits and outward documents
            ' subtract. Example: opening 100, mf1 30, mf2 20, mf3 10 and mt1 5 give 5 + 20 + 100 -
            ' (10 + 30) = 85.
            rb = Val(mt1) + Val(mf2) + Val(mbal1) - (Val(mf3) + Val(mf1))
            ' Format yields a string with two decimals and no thousands separator, so 85 becomes
            ' "85.00" and -1234.5 becomes "-1234.50".
            ReturnRoundBalance_p = Format(rb, "#########0.00")
        End If

    End Function


End Class
