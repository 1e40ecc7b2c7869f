' Computes a call's deadline date and time from its opening date, opening time and priority, using
' the service-level row tied to its contract or to a default code. The row being changed arrives
' through DataColumnChangeEventArgs. The SLA table is loaded through oCldGchi, and the count for
' the priority is taken from it. The count is then spent either as whole days or as half-hour
' slots across up to two daily shifts, skipping Saturdays and/or Sundays according to tb_contfest.
' The result goes back through the ByRef strData and dOra. Class fields holding the last contract,
' priority, date and time are checked first and updated on success, so a repeat call with the same
' four inputs does nothing.
Option Strict Off
Option Explicit On

Imports SytaVan.CLN__STD

Partial Public Class CLECSGCHI
	Inherits SytaVan.CLE__BASE
	
	'Dichiarazione oggetti globali
	
	' riferimento al custom object

    'Variabili per la gestione dell'impegno.
    '30/11/2007

    ''' <summary>
    ''' Returns True only when strData and dOra were recomputed. When it returns False because of
    ''' unchanged inputs, both are left untouched. The SLA exits further down return False after
    ''' both were already set to the call date and time (decimal hours).
    ''' </summary>
    Public Overridable Function CalcolaGiorniOre(ByRef strData As String, ByRef dOra As Decimal, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean

        ' oDs is filled by each oCldGchi call, and every read below expects it to hold a TABTSLA
        ' table.
        Dim oDs As DataSet = Nothing
        ' dOrebas holds the count for the call's priority, in days or hours depending on tb_ggore;
        ' in hours mode it is spent half an hour per pass.
        Dim dOrebas As Decimal
        ' The dDal/dAl pairs are the start and end of the first and second daily shift, in decimal
        ' hours; a second shift with both bounds zero counts as absent.
        Dim dDal1 As Decimal
        Dim dAl1 As Decimal
        Dim dDal2 As Decimal
        Dim dAl2 As Decimal
        Dim appo As String
        Dim i As Integer
        Dim nIdsla As Integer
        Try

            'Controllo se coincidono i valori inseriti con quelli del precedente impegno.
            'se corrispondono non effettuo il calcolo della data/ora fine impegno, mantengo gli stessi valori.
            '30/11/2007
            If lNumcontrPrev = NTSCInt(e.Row("op_numcontr")) And strPriorPrev = NTSCStr(e.Row("op_prior")) And strDatchiaPrev = NTSCStr(e.Row("op_datchia")) And dOrachiaPrev = NTSCDec(e.Row("op_orachia")) Then
                ' The four saved fields are written only at the end of a successful run, so an
                ' early False further down leaves them unchanged and the next change is compared
                ' against the last completed calculation.
                Return False
            End If

            ' Without a contract, nSLADefault is the only SLA source, and zero there means there
            ' is nothing to look up. nIdsla starts from the default and is replaced below when the
            ' contract names its own SLA.
            If NTSCInt(e.Row("op_numcontr")) = 0 And nSLADefault = 0 Then
                Return False
            Else
                nIdsla = nSLADefault
            End If

            strData = NTSCStr(e.Row("op_datchia"))
            ' op_orachia is already in decimal hours, as the half-hour arithmetic below needs. The
            ' result is converted back by ConvOra100Ora60 at the end.
            dOra = NTSCDec(e.Row("op_orachia"))

            If NTSCInt(e.Row("op_numcontr")) <> 0 Then
                ' Loads the contract's SLA link for the current company; an empty TABTSLA or a
                ' blank tb_codtsla keeps the default code.
                oCldGchi.CalcolaGiorniOre(strDittaCorrente, NTSCStr(e.Row("op_numcontr")), oDs)
                If oDs.Tables("TABTSLA").Rows.Count > 0 Then
                    If NTSCStr(oDs.Tables("TABTSLA").Rows(0)("tb_codtsla")) <> "" Then
                        nIdsla = NTSCInt(oDs.Tables("TABTSLA").Rows(0)("tb_codtsla"))
                    End If
                End If
            Else
                ' With no contract, the default code must exist as a row before it is used.
                oCldGchi.CalcolaGiorniOre2(strDittaCorrente, nSLADefault, oDs)
                If oDs.Tables("TABTSLA").Rows.Count = 0 Then Return False
            End If
            ' Reached when a contract's SLA link is blank and there is no default code.
            If nIdsla = 0 Then Return False
            ' Reloads TABTSLA as the full SLA row for nIdsla. Every later read uses Rows(0) of
            ' this table, so an empty result makes those reads raise and ends in the Catch.
            oCldGchi.CalcolaGiorniOre3(strDittaCorrente, nIdsla, oDs)
            ' Only priorities 0.5, 1 and 2 have a count. Any other value leaves dOrebas at its
            ' initial zero, so the date and time stay the call's own and only the final time
            ' conversion runs.
            Select Case NTSCDec(e.Row("op_prior"))
                Case NTSCDec(0.5)
                    dOrebas = NTSCDec(oDs.Tables("TABTSLA").Rows(0)("tb_ngioorebas"))
                Case CDec(1)
                    dOrebas = NTSCDec(oDs.Tables("TABTSLA").Rows(0)("tb_ngiooremed"))
                Case CDec(2)
                    dOrebas = NTSCDec(oDs.Tables("TABTSLA").Rows(0)("tb_ngioorealt"))
            End Select

            If dOrebas = 0 Then
            Else
                ' tb_ggore chooses days (G) or hours (O); any other value leaves date and time as
                ' the call's own, still converted at the end.
                appo = NTSCStr(oDs.Tables("TABTSLA").Rows(0)("tb_ggore"))
                If appo = "G" Then 'Giorni

                    ' Each unit of the count moves the date to the next counted day: with S every
                    ' day, with N Monday to Friday, with T Monday to Saturday. Example with N: a
                    ' Friday call with 2 days goes to Monday, then Tuesday. An unrecognised
                    ' tb_contfest leaves the date unchanged.
                    For i = 1 To NTSCInt(dOrebas)
                        If NTSCStr(oDs.Tables("TABTSLA").Rows(0)("tb_contfest")) = "S" Then
                            strData = DateAdd("d", 1, NTSCDate(strData)).ToShortDateString
                        ElseIf NTSCStr(oDs.Tables("TABTSLA").Rows(0)("tb_contfest")) = "N" Then
                            Do 'Weekday: 1=domenica,2=lunedi',....,7= sabato.
                                strData = DateAdd("d", 1, NTSCDate(strData)).ToShortDateString
                            Loop Until Weekday(NTSCDate(strData)) <> 7 And Weekday(NTSCDate(strData)) <> 1
                        ElseIf NTSCStr(oDs.Tables("TABTSLA").Rows(0)("tb_contfest")) = "T" Then
                            Do 'Weekday: 1=domenica,2=lunedi',....,7= sabato.
                                strData = DateAdd("d", 1, NTSCDate(strData)).ToShortDateString
                            Loop Until Weekday(NTSCDate(strData)) <> 1
                        End If
                    Next

                    ' In day mode the deadline time is the end of the working day: the second
                    ' shift's end when set, otherwise the first's. With neither set, dOra stays
                    ' the call time.
                    If NTSCInt(oDs.Tables("TABTSLA").Rows(0)("tb_al2")) <> 0 Then
                        dOra = NTSCDec(oDs.Tables("TABTSLA").Rows(0)("tb_al2"))
                    ElseIf NTSCDec(oDs.Tables("TABTSLA").Rows(0)("tb_al1")) <> 0 Then
                        dOra = NTSCDec(oDs.Tables("TABTSLA").Rows(0)("tb_al1"))
                    End If


                ElseIf appo = "O" Then 'Ore

                    ' Hours mode works in half-hour units, so the shift bounds and the call time
                    ' are first moved down to a whole or half hour: 8.25 becomes 8, 8.75 becomes
                    ' 8.5, and 8.5 stays.
                    dDal1 = NTSCDec(oDs.Tables("TABTSLA").Rows(0)("tb_dal1"))
                    dAl1 = NTSCDec(oDs.Tables("TABTSLA").Rows(0)("tb_al1"))
                    dDal2 = NTSCDec(oDs.Tables("TABTSLA").Rows(0)("tb_dal2"))
                    dAl2 = NTSCDec(oDs.Tables("TABTSLA").Rows(0)("tb_al2"))


                    '-------------------------------------------------
                    'Tolgo lo zero dopo la , negli orari di inizio e fine lavoro.
                    '-------------------------------------------------
                    If dDal1 - Int(dDal1) = 0 Then
                    ElseIf dDal1 - Int(dDal1) < NTSCDec(0.5) Then
                        dDal1 = Int(dDal1)
                    Else
                        dDal1 = NTSCDec(Int(dDal1) + 0.5)
                    End If
                    If dAl1 - Int(dAl1) = 0 Then
                    ElseIf dAl1 - Int(dAl1) < NTSCDec(0.5) Then
                        dAl1 = Int(dAl1)
                    Else
                        dAl1 = NTSCDec(Int(dAl1) + 0.5)
                    End If
                    If dDal2 - Int(dDal2) = 0 Then
                    ElseIf dDal2 - Int(dDal2) < NTSCDec(0.5) Then
                        dDal2 = Int(dDal2)
                    Else
                        dDal2 = NTSCDec(Int(dDal2) + 0.5)
                    End If
                    If dAl2 - Int(dAl2) = 0 Then
                    ElseIf dAl2 - Int(dAl2) < NTSCDec(0.5) Then
                        dAl2 = Int(dAl2)
                    Else
                        dAl2 = NTSCDec(Int(dAl2) + 0.5)
                    End If
                    If dOra - Int(dOra) = 0 Then
                    ElseIf dOra - Int(dOra) < NTSCDec(0.5) Then
                        ' Rounding the call time down means a call at 9.25 starts counting from 9.
                        dOra = Int(dOra)
                    Else
                        dOra = NTSCDec(Int(dOra) + 0.5)
                    End If
                    '-------------------------------------------------

                    'La prima ora è compresa fra dal1 e al1.
                    If dOra < dDal1 Then
                        ' A call before the first shift starts at that shift's beginning on the
                        ' same day. The day moves forward only when it is not a counted day for N
                        ' or T; S never moves it.
                        dOra = dDal1
                        Select Case NTSCStr(oDs.Tables("TABTSLA").Rows(0)("tb_contfest"))
                            Case "S"
                            Case "N"
                                If Weekday(NTSCDate(strData)) = 7 Or Weekday(NTSCDate(strData)) = 1 Then 'Weekday: 1=domenica,2=lunedi',....,7= sabato.
                                    Do
                                        strData = DateAdd("d", 1, NTSCDate(strData)).ToShortDateString
                                    Loop Until Weekday(NTSCDate(strData)) <> 7 And Weekday(NTSCDate(strData)) <> 1
                                End If
                            Case "T"
                                If Weekday(NTSCDate(strData)) = 1 Then 'Weekday: 1=domenica,2=lunedi',....,7= sabato.
                                    Do
                                        strData = DateAdd("d", 1, NTSCDate(strData)).ToShortDateString
                                    Loop Until Weekday(NTSCDate(strData)) <> 1
                                End If
                        End Select
                    ElseIf dOra >= dDal1 And dOra <= dAl1 Then
                    Else
                        ' Past the first shift with no second shift defined: counting starts at
                        ' the first shift's beginning on the next counted day.
                        If dDal2 = 0 And dAl2 = 0 Then
                            dOra = dDal1
                            Select Case NTSCStr(oDs.Tables("TABTSLA").Rows(0)("tb_contfest"))
                                Case "S"
                                    strData = DateAdd("d", 1, NTSCDate(strData)).ToShortDateString
                                Case "N"
                                    Do
                                        strData = DateAdd("d", 1, NTSCDate(strData)).ToShortDateString
                                    Loop Until Weekday(NTSCDate(strData)) <> 7 And Weekday(NTSCDate(strData)) <> 1
                                Case "T"
                                    Do
                                        strData = DateAdd("d", 1, NTSCDate(strData)).ToShortDateString
                                    Loop Until Weekday(NTSCDate(strData)) <> 1
                            End Select
                        ElseIf dOra < dDal2 Then
                            ' Between the two shifts: counting starts at the second shift's
                            ' beginning on the same day, with the same weekend adjustment as
                            ' before the first shift.
                            dOra = dDal2
                            Select Case NTSCStr(oDs.Tables("TABTSLA").Rows(0)("tb_contfest"))
                                Case "S"
                                Case "N"
                                    If Weekday(NTSCDate(strData)) = 7 Or Weekday(NTSCDate(strData)) = 1 Then 'Weekday: 1=domenica,2=lunedi',....,7= sabato.
                                        Do
                                            strData = DateAdd("d", 1, NTSCDate(strData)).ToShortDateString
                                        Loop Until Weekday(NTSCDate(strData)) <> 7 And Weekday(NTSCDate(strData)) <> 1
                                    End If
                                Case "T"
                                    If Weekday(NTSCDate(strData)) = 1 Then 'Weekday: 1=domenica,2=lunedi',....,7= sabato.
                                        Do
                                            strData = DateAdd("d", 1, NTSCDate(strData)).ToShortDateString
                                        Loop Until Weekday(NTSCDate(strData)) <> 1
                                    End If
                            End Select
                        ElseIf dOra >= dDal2 And dOra <= dAl2 Then
                        Else 'dOra > dAl2
                            ' After the second shift: counting starts at the first shift's
                            ' beginning on the next counted day. A call inside a shift keeps its
                            ' date even on a non-counted day; the check after the loop handles
                            ' that.
                            dOra = dDal1
                            Select Case NTSCStr(oDs.Tables("TABTSLA").Rows(0)("tb_contfest"))
                                Case "S"
                                    strData = DateAdd("d", 1, NTSCDate(strData)).ToShortDateString
                                Case "N"
                                    Do
                                        strData = DateAdd("d", 1, NTSCDate(strData)).ToShortDateString
                                    Loop Until Weekday(NTSCDate(strData)) <> 7 And Weekday(NTSCDate(strData)) <> 1
                                Case "T"
                                    Do
                                        strData = DateAdd("d", 1, NTSCDate(strData)).ToShortDateString
                                    Loop Until Weekday(NTSCDate(strData)) <> 1
                            End Select
                        End If
                    End If

                    ' Each pass consumes one half-hour slot, and dOra ends as the end of that
                    ' slot. Example with shifts 8-12 and 14-18, call at 11 and 2 hours: the slots
                    ' end at 11.5, 12 and 14.5 (the jump to the second shift), then 15. That gives 1 hour in
                    ' each shift. A count that is not a whole number of half hours ends with the
                    ' slot it falls in, so 1.25 hours takes three slots.
                    Do
                        ' A slot is accepted when its end lies inside a shift with the bounds
                        ' included, so a slot ending exactly at dAl1 still belongs to the first
                        ' shift.
                        dOra = NTSCDec(dOra + 0.5)
                        dOrebas = NTSCDec(dOrebas - 0.5)
                        If dOra >= dDal1 And dOra <= dAl1 Then
                        Else 'dOra > dAl1
                            ' This is the same single-shift test used for the start position
                            ' above.
                            If dDal2 <> 0 Or dAl2 <> 0 Then
                                If dOra < dDal2 Then
                                    ' Jumping from the gap to dDal2 + 0.5 spends this pass's half
                                    ' hour as the first slot of the second shift rather than in
                                    ' the gap.
                                    dOra = NTSCDec(dDal2 + 0.5)
                                End If
                                If Not (dOra >= dDal2 And dOra <= dAl2) Then
                                    ' Past the second shift, this pass's slot becomes the first
                                    ' one of the next counted day, ending at dDal1 + 0.5.
                                    dOra = NTSCDec(dDal1 + 0.5)
                                    Select Case NTSCStr(oDs.Tables("TABTSLA").Rows(0)("tb_contfest"))
                                        Case "S"
                                            strData = DateAdd("d", 1, NTSCDate(strData)).ToShortDateString
                                        Case "N"
                                            Do
                                                strData = DateAdd("d", 1, NTSCDate(strData)).ToShortDateString
                                            Loop Until Weekday(NTSCDate(strData)) <> 7 And Weekday(NTSCDate(strData)) <> 1
                                        Case "T"
                                            Do
                                                strData = DateAdd("d", 1, NTSCDate(strData)).ToShortDateString
                                            Loop Until Weekday(NTSCDate(strData)) <> 1
                                    End Select
                                End If
                            Else
                                ' Single shift: tb_dal1 is re-read and rounded the same way as
                                ' dDal1, and this pass's slot becomes the first of the next
                                ' counted day. Example with 8-12, a call at 11.5 and 1 hour: slots
                                ' end at 12, then at 8.5 the next day.
                                dOra = NTSCDec(oDs.Tables("TABTSLA").Rows(0)("tb_dal1"))
                                'controllo eventuale pulizia decimale
                                If dOra - Int(dOra) = 0 Then
                                ElseIf dOra - Int(dOra) < NTSCDec(0.5) Then
                                    dOra = Int(dOra)
                                Else
                                    dOra = NTSCDec(Int(dOra) + 0.5)
                                End If
                                dOra = NTSCDec(dOra + 0.5)
                                Select Case NTSCStr(oDs.Tables("TABTSLA").Rows(0)("tb_contfest"))
                                    Case "S"
                                        strData = DateAdd("d", 1, NTSCDate(strData)).ToShortDateString
                                    Case "N"
                                        Do
                                            strData = DateAdd("d", 1, NTSCDate(strData)).ToShortDateString
                                        Loop Until Weekday(NTSCDate(strData)) <> 7 And Weekday(NTSCDate(strData)) <> 1
                                    Case "T"
                                        Do
                                            strData = DateAdd("d", 1, NTSCDate(strData)).ToShortDateString
                                        Loop Until Weekday(NTSCDate(strData)) <> 1
                                End Select
                            End If
                        End If

                    Loop Until dOrebas <= 0

                    ' The date can still be a non-counted day, for example when the call sat
                    ' inside a shift on such a day and the count ran out that same day. The date
                    ' is then moved to the next counted day, and the time is kept.
                    Select Case NTSCStr(oDs.Tables("TABTSLA").Rows(0)("tb_contfest"))
                        Case "S"
                        Case "N"
                            If Weekday(NTSCDate(strData)) = 7 Or Weekday(NTSCDate(strData)) = 1 Then 'Weekday: 1=domenica,2=lunedi',....,7= sabato.
                                Do
                                    strData = DateAdd("d", 1, NTSCDate(strData)).ToShortDateString
                                Loop Until Weekday(NTSCDate(strData)) <> 7 And Weekday(NTSCDate(strData)) <> 1
                            End If
                        Case "T"
                            If Weekday(NTSCDate(strData)) = 1 Then 'Weekday: 1=domenica,2=lunedi',....,7= sabato.
                                Do
                                    strData = DateAdd("d", 1, NTSCDate(strData)).ToShortDateString
                                Loop Until Weekday(NTSCDate(strData)) <> 1
                            End If
                    End Select
                End If

            End If
            ' Runs for both modes and for a zero count, so the day-mode shift end and the call
            ' time are converted too.
            dOra = ConvOra100Ora60(dOra)

            'Variabili per la gestione dell'impegno.
            '30/11/2007
            strDatchiaPrev = NTSCStr(e.Row("op_datchia"))
            ' Saving the inputs only here, after the result is built, is what lets the check at
            ' the top skip the next call with identical inputs.
            dOrachiaPrev = NTSCDec(e.Row("op_orachia"))
            lNumcontrPrev = NTSCInt(e.Row("op_numcontr"))
            strPriorPrev = NTSCStr(e.Row("op_prior"))

            Return True

        Catch ex As Exception
            ' GestErrorCallThrow decides whether the error reaches the caller as an NTSException
            ' or as a remote event. In the second case the function ends without a Return and so
            ' yields False, and strData and dOra may already be partly changed.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try

    End Function

End Class
