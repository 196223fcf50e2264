' Builds a two-sided balance sheet in a flex grid by walking the balancesheet table's group tree
' depth-first, starting from the group number passed in. Each group row opens its own connection,
' recurses into its child groups, and then writes that group's own heading and balance. If the
' group shows detail, it then writes each ledger under it that has a nonzero balance. grouptype
' "L" rows go to columns 0–1 at lrow and "A" rows go to columns 3–4 at arow. Because arow and lrow
' are passed ByRef through every recursive call, each side fills downward in one continuous run.
Option Strict Off
Option Explicit On

Partial Public Class PmsRenrevia4

	''' <summary>
	''' GroupAcNo is the groupaccno whose direct child groups are listed. arow and lrow must hold
	''' the next free grid row for the asset and liability columns. They come back advanced by
	''' however many rows this call and its descendants wrote.
	''' </summary>
	Public Function BsheetRecord(ByVal constring As String, ByRef GroupAcNo As Object, ByRef target As AxMSHierarchicalFlexGridLib.AxMSHFlexGrid, ByRef arow As Object, ByRef lrow As Object) As Object
		' Apart from a failed group query, errors never stop the walk; a failing statement is
		' skipped and the next one runs.
		On Error Resume Next

        Dim Cn As New ADODB.Connection 'connection
        ' Each recursive level opens and closes its own connection, so a deep tree holds one open
        ' connection per level at once.
        Cn.Open(constring)
		Dim grow As Integer
		Dim lrcrow As Int32 'last row for credit

        Dim rsalter As New ADODB.Recordset
        Dim rsalter1 As New ADODB.Recordset

		Dim GroupAcNo1 As Object
        rsalter1 = Nothing
        rsalter1 = New ADODB.Recordset
		' Str puts a leading space before positive numbers and LTrim strips it, so group 12
		' becomes "groupunder = 12".
		rsalter1.Open("select balancesheet.* from  balancesheet " & "where gtype = 'G' and groupunder = " & LTrim(Str(GroupAcNo)), Cn, ADODB.CursorTypeEnum.adOpenStatic)
		' Err is not cleared after Cn.Open, so a connection that failed to open also lands here
		' and skips the walk.
		If Err.Number <> 0 Then GoTo CloseRecords
		If rsalter1.RecordCount > 0 Then
			rsalter1.MoveFirst()
			Do While Not rsalter1.EOF
                ' A True result ends this level's loop and closes its recordsets. A caller higher
                ' up the recursion then carries on with its own next group.
                If JK_ReSetProgressbar("Balance Sheet ", "Preparing...", 0, 0, "", -1) Then GoTo CloseRecords

                GroupAcNo1 = rsalter1.Fields("groupaccno").Value
                ' The recursion runs before this group's own row is written, so the rows of a
                ' group's subgroups appear above the group's heading.
                BsheetRecord(constring, GroupAcNo1, target, arow, lrow)
                rsalter = Nothing
                rsalter = New ADODB.Recordset
                ' Ledger rows are fetched for every group, but they are only read when showdetail
                ' is True. Zero balances are filtered here rather than in the loops.
                rsalter.Open("select balancesheet.* from  balancesheet " & "where gtype = 'L' and groupunder = " & LTrim(Str(rsalter1.Fields("groupaccno").Value)) & " and clbalance <> 0 ", Cn, ADODB.CursorTypeEnum.adOpenStatic)
                ' Only groups with a nonzero closing balance get a row; others are skipped but
                ' their subgroups were already written by the recursion.
                If rsalter1.Fields("grouptype").Value = "L" And Val(rsalter1.Fields("clbalance").Value) <> 0 Then
                    If lrcrow = 0 Then
                        ' Growth keeps one spare row below the pointer: with Rows = 10 and lrow =
                        ' 8, Rows becomes 11, row 8 is written, and lrow moves to 9, which is
                        ' again Rows - 2.
                        If lrow = target.Rows - 2 Then
                            target.Rows = target.Rows + 1
                        End If
                        target.set_TextMatrix(lrow, 0, rsalter1.Fields("groupname").Value)
                        If rsalter1.Fields("showdetail").Value = False Then
                            ' Liability amounts are shown with the sign flipped: a clbalance of
                            ' -1500 is written as "1500.00", and 200 as "(-)200.00".
                            If Val(rsalter1.Fields("clbalance").Value) > 0 Then
                                ' The format always gives at least one integer digit and two
                                ' decimals, so 0.5 shows as "0.50".
                                target.set_TextMatrix(lrow, 1, "(-)" & Format(rsalter1.Fields("clbalance").Value, "########0.00"))
                            Else
                                target.set_TextMatrix(lrow, 1, Format(rsalter1.Fields("clbalance").Value * -1, "########0.00"))
                            End If
                        End If
                        lrow = lrow + 1
                    Else
                        If arow = target.Rows - 2 Then
                            target.Rows = target.Rows + 1
                        End If
                        target.set_TextMatrix(arow, 3, rsalter1.Fields("groupname").Value)
                        If rsalter1.Fields("showdetail").Value = False Then
                            If rsalter1.Fields("clbalance").Value > 0 Then
                                target.set_TextMatrix(arow, 4, Format(rsalter1.Fields("clbalance").Value, "########0.00"))
                            Else
                                target.set_TextMatrix(arow, 4, "(-)" & Format(rsalter1.Fields("clbalance").Value * -1, "########0.00"))
                            End If
                        End If
                        arow = arow + 1
                    End If
					grow = grow + 1
                    ' With showdetail True the heading above was written without an amount, and
                    ' the group's ledgers follow beneath it with their own amounts.
                    If rsalter1.Fields("showdetail").Value = True Then
                        If rsalter.RecordCount > 0 Then
							rsalter.MoveFirst()
							Do While Not rsalter.EOF
								If lrcrow = 0 Then
									If lrow = target.Rows - 2 Then
										target.Rows = target.Rows + 1
									End If
                                    target.set_TextMatrix(lrow, 0, rsalter.Fields("groupname").Value)
                                    ' Ledger rows use the same flipped sign as their liability
                                    ' group; zero cannot reach here because the query excludes it.
                                    If rsalter.Fields("clbalance").Value >= 0 Then
                                        target.set_TextMatrix(lrow, 1, "(-)" & Format(rsalter.Fields("clbalance").Value, "########0.00"))
                                    Else
                                        target.set_TextMatrix(lrow, 1, Format(rsalter.Fields("clbalance").Value * -1, "#########0.00"))
                                    End If
                                    lrow = lrow + 1
								Else
									If arow = target.Rows - 2 Then
										target.Rows = target.Rows + 1
									End If
                                    target.set_TextMatrix(arow, 3, rsalter.Fields("groupname").Value)
                                    If rsalter.Fields("clbalance").Value >= 0 Then
                                        target.set_TextMatrix(arow, 4, "(-)" & Format(rsalter.Fields("clbalance").Value, "########0.00"))
                                    Else
                                        target.set_TextMatrix(arow, 4, Format(rsalter.Fields("clbalance").Value * -1, "#########0.00"))
                                    End If
                                    arow = arow + 1
                                End If
								grow = grow + 1
                                If JK_ReSetProgressbar("Balance Sheet ", "Preparing...", 0, 0, "", -1) Then GoTo CloseRecords

								rsalter.MoveNext()
                            Loop
                        End If
                    End If
                ElseIf rsalter1.Fields("grouptype").Value = "A" And rsalter1.Fields("clbalance").Value <> 0 Then
                    If lrcrow = 0 Then
                        If arow = target.Rows - 2 Then
                            target.Rows = target.Rows + 1
                        End If
                        target.set_TextMatrix(arow, 3, rsalter1.Fields("groupname").Value)
                        If rsalter1.Fields("showdetail").Value = False Then
                            If rsalter1.Fields("clbalance").Value > 0 Then
                                target.set_TextMatrix(arow, 4, Format(rsalter1.Fields("clbalance").Value, "########0.00"))
                            Else
                                target.set_TextMatrix(arow, 4, "(-)" & Format(rsalter1.Fields("clbalance").Value * -1, "#########0.00"))
                            End If
                        End If
                        arow = arow + 1
                    Else
                        If lrow = target.Rows - 2 Then
                            target.Rows = target.Rows + 1
                        End If
                        target.set_TextMatrix(lrow, 0, rsalter1.Fields("groupname").Value)
                        If rsalter1.Fields("showdetail").Value = False Then
                            If rsalter1.Fields("clbalance").Value > 0 Then
                                target.set_TextMatrix(lrow, 1, "(-)" & Format(rsalter1.Fields("clbalance").Value, "########0.00"))
                            Else
                                target.set_TextMatrix(lrow, 1, Format(rsalter1.Fields("clbalance").Value * -1, "#########0.00"))
                            End If
                        End If
                        lrow = lrow + 1
                    End If
                    ' grow counts every row written at this level, heading and ledger alike.
                    grow = grow + 1
                    If rsalter1.Fields("showdetail").Value = True Then
                        If rsalter.RecordCount > 0 Then
                            rsalter.MoveFirst()
                            Do While Not rsalter.EOF
                                ' The progress check runs both before and after each asset ledger
                                ' row, so a cancel can stop the loop before the row is written.
                                If JK_ReSetProgressbar("Balance Sheet ", "Preparing...", 0, 0, "", -1) Then GoTo CloseRecords

                                If lrcrow = 0 Then
                                    If arow = target.Rows - 2 Then
                                        target.Rows = target.Rows + 1
                                    End If
                                    target.set_TextMatrix(arow, 3, rsalter.Fields("groupname").Value)
                                    ' Asset ledgers follow the asset group rule; exactly zero
                                    ' would take the "(-)" branch, but the query keeps zeros out.
                                    If rsalter.Fields("clbalance").Value > 0 Then
                                        target.set_TextMatrix(arow, 4, Format(rsalter.Fields("clbalance").Value, "########0.00"))
                                    Else
                                        target.set_TextMatrix(arow, 4, "(-)" & Format(rsalter.Fields("clbalance").Value * -1, "#########0.00"))
                                    End If
                                    arow = arow + 1
                                Else
                                    If lrow = target.Rows - 2 Then
                                        target.Rows = target.Rows + 1
                                    End If
                                    target.set_TextMatrix(lrow, 0, rsalter.Fields("groupname").Value)
                                    If rsalter.Fields("clbalance").Value > 0 Then
                                        target.set_TextMatrix(lrow, 1, Format(rsalter.Fields("clbalance").Value, "########0.00"))
                                    Else
                                        target.set_TextMatrix(lrow, 1, "(-)" & Format(rsalter.Fields("clbalance").Value * -1, "#########0.00"))
                                    End If
                                    lrow = lrow + 1
                                End If
                                grow = grow + 1
                                If JK_ReSetProgressbar("Balance Sheet ", "Preparing...", 0, 0, "", -1) Then GoTo CloseRecords

                                rsalter.MoveNext()
                            Loop
                        End If
                    End If
                End If
                ' Advancing only after the group's ledgers are written keeps the ledgers directly
                ' under their group heading.
                rsalter1.MoveNext()
            Loop
		End If
CloseRecords:
		' State 1 is adStateOpen; this check lets the same exit path run whether or not each
		' recordset got opened before an abort or error.
		If rsalter1.State = 1 Then rsalter1.Close()
        If rsalter.State = 1 Then rsalter.Close()
        ' The connection is closed last, after the recordsets that used it.
        If Cn.State = 1 Then Cn.Close()
	End Function
End Class
