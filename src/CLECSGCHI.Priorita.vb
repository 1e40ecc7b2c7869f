Imports System.Data.OleDb
Imports SytaVan.CLN__STD
Imports SytaVan.CLU_STRINGHE

Partial Public Class CLECSGCHI
    Inherits CLE__BASE


    ''' <summary>
    ''' Recomputes op_datscad and xx_orascad before the priority changes, using the contract's SLA
    ''' or nSLADefault. tb_ggore G counts whole days. O counts hours in half-hour steps within the
    ''' tb_dal1–tb_al1 and tb_dal2–tb_al2 shifts.
    ''' </summary>
    Public Overridable Sub BeforeColUpdate_op_prior(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Dim nSLAp As Integer = 0
        Dim dOraScad As Decimal = 0
        Dim dOraIniMat As Decimal = 0
        Dim dOraIniPom As Decimal = 0
        Dim dOraFinMat As Decimal = 0
        Dim dOraFinPom As Decimal = 0
        Dim nNumGiorni As Decimal = 0
        Dim strDatScad As String = ""
        Dim dtTabTsla As New DataTable

        Try
            ' With the same contract, priority, closing date and time as the last completed
            ' calculation, the deadline is left untouched.
            If lNumcontrPrev = NTSCInt(e.Row("op_numcontr")) And strPriorPrev = NTSCStr(e.ProposedValue) And NTSCDate(strDatchiaPrev) = NTSCDate(e.Row("op_datchia")) And dOrachiaPrev = NTSCDec(e.Row("xx_orachia")) Then Exit Sub

            ' A calculation needs either a contract or a default SLA.
            If NTSCInt(e.Row("op_numcontr")) = 0 And nSLADefault = 0 Then Exit Sub

            nSLAp = nSLADefault

            strDatScad = NTSCStr(e.Row("op_datchia"))
            dOraScad = NTSCDec(e.Row("op_orachia"))

            ' If LeggiTabtsla returns False or leaves a zero SLA, the deadline columns are not
            ' written.
            If Not LeggiTabtsla(NTSCInt(e.Row("op_numcontr")), nSLAp) Then Exit Sub
            If nSLAp = 0 Then Exit Sub
            '******** lettura SLA
            If Not oCldGchi.ValCodiceDb(nSLAp.ToString, strDittaCorrente, "TABTSLA", "N", "", dtTabTsla, "", "", "") Then Exit Sub
            ' Priority values 0.5, 1 and 2 select the base, medium and high counts. Any other
            ' value leaves the count at zero.
            Select Case NTSCDec(e.ProposedValue)
                Case NTSCDec(0.5)
                    nNumGiorni = NTSCDec(dtTabTsla.Rows(0).Item("tb_ngioorebas"))
                Case 1
                    nNumGiorni = NTSCDec(dtTabTsla.Rows(0).Item("tb_ngiooremed"))
                Case 2
                    nNumGiorni = NTSCDec(dtTabTsla.Rows(0).Item("tb_ngioorealt"))
            End Select

            ' With a zero count, the start date and time are written back as the deadline.
            If nNumGiorni = 0 Then
            Else

                '*** lettura della griglia dell'orario di lavoro ***
                If NTSCStr(dtTabTsla.Rows(0).Item("tb_ggore")) = "G" Then
                    For nContatore As Integer = 1 To NTSCInt(nNumGiorni)
                        ' S counts every calendar day, N skips Saturday and Sunday, and T skips
                        ' only Sunday. The start date itself is never counted, even when it falls
                        ' on a weekend.
                        Select Case NTSCStr(dtTabTsla.Rows(0).Item("tb_contfest"))
                            Case "S"
                                ' The date is kept as text: each step reparses it with NTSCDate
                                ' and stores it back with ToString.
                                strDatScad = (NTSCDate(strDatScad).AddDays(1)).ToString
                            Case "N"
                                Do
                                    strDatScad = (NTSCDate(strDatScad).AddDays(1)).ToString
                                Loop Until NTSCDate(strDatScad).DayOfWeek <> DayOfWeek.Saturday And NTSCDate(strDatScad).DayOfWeek <> DayOfWeek.Sunday
                            Case "T"
                                Do
                                    strDatScad = (NTSCDate(strDatScad).AddDays(1)).ToString
                                Loop Until NTSCDate(strDatScad).DayOfWeek <> DayOfWeek.Sunday

                        End Select
                    Next
                    ' The deadline time is the end of the afternoon shift, or the end of the
                    ' morning shift when there is none. With neither, the starting time stays.
                    If NTSCDec(dtTabTsla.Rows(0).Item("tb_al2")) <> 0 Then
                        dOraScad = NTSCDec(dtTabTsla.Rows(0).Item("tb_al2"))
                    ElseIf NTSCDec(dtTabTsla.Rows(0).Item("tb_al1")) <> 0 Then
                        dOraScad = NTSCDec(dtTabTsla.Rows(0).Item("tb_al1"))
                    End If

                ElseIf NTSCStr(dtTabTsla.Rows(0).Item("tb_ggore")) = "O" Then
                    dOraIniMat = NTSCDec(dtTabTsla.Rows(0).Item("tb_dal1"))
                    dOraFinMat = NTSCDec(dtTabTsla.Rows(0).Item("tb_al1"))

                    dOraIniPom = NTSCDec(dtTabTsla.Rows(0).Item("tb_dal2"))
                    dOraFinPom = NTSCDec(dtTabTsla.Rows(0).Item("tb_al2"))

                    '*** determina la prima data di scadenza in funzione dell'orario di lavoro ***
                    Select Case dOraIniMat - Int(dOraIniMat)
                        Case 0
                        Case Is < NTSCDec(0.5)
                            dOraIniMat = Int(dOraIniMat)
                        Case Else
                            dOraIniMat = Int(dOraIniMat) + NTSCDec(0.5)
                    End Select
                    Select Case dOraFinMat - Int(dOraFinMat)
                        Case 0
                        Case Is < NTSCDec(0.5)
                            dOraFinMat = Int(dOraFinMat)
                        Case Else
                            dOraFinMat = Int(dOraFinMat) + NTSCDec(0.5)
                    End Select
                    Select Case dOraIniPom - Int(dOraIniPom)
                        Case 0
                        Case Is < NTSCDec(0.5)
                            dOraIniPom = Int(dOraIniPom)
                        Case Else
                            dOraIniPom = Int(dOraIniPom) + NTSCDec(0.5)
                    End Select
                    Select Case dOraFinPom - Int(dOraFinPom)
                        Case 0
                        Case Is < NTSCDec(0.5)
                            dOraFinPom = Int(dOraFinPom)
                        Case Else
                            dOraFinPom = Int(dOraFinPom) + NTSCDec(0.5)
                    End Select
                    Select Case dOraScad - Int(dOraScad)
                        Case 0
                        Case Is < NTSCDec(0.5)
                            dOraScad = Int(dOraScad)
                        Case Else
                            dOraScad = Int(dOraScad) + NTSCDec(0.5)
                    End Select


                    ' Before the morning start, counting begins at the morning start on the same
                    ' date, moved off a skipped weekend day when tb_contfest is N or T.
                    If dOraScad < dOraIniMat Then
                        dOraScad = dOraIniMat
                        Select Case NTSCStr(dtTabTsla.Rows(0).Item("tb_contfest"))
                            Case "S"
                            Case "N"
                                Do Until NTSCDate(strDatScad).DayOfWeek <> DayOfWeek.Saturday And NTSCDate(strDatScad).DayOfWeek <> DayOfWeek.Sunday
                                    strDatScad = (NTSCDate(strDatScad).AddDays(1)).ToString
                                Loop
                            Case "T"
                                Do Until NTSCDate(strDatScad).DayOfWeek <> DayOfWeek.Sunday
                                    strDatScad = (NTSCDate(strDatScad).AddDays(1)).ToString
                                Loop

                        End Select

                    ElseIf dOraScad >= dOraIniMat And dOraScad <= dOraFinMat Then
                        'caso già trattato  

                    Else
                        ' After the morning shift with no afternoon shift, counting begins at the
                        ' next allowed day's morning start.
                        If dOraIniPom = 0 And dOraFinPom = 0 Then
                            dOraScad = dOraIniMat
                            Select Case NTSCStr(dtTabTsla.Rows(0).Item("tb_contfest"))
                                Case "S"
                                    strDatScad = (NTSCDate(strDatScad).AddDays(1)).ToString
                                Case "N"
                                    Do
                                        strDatScad = (NTSCDate(strDatScad).AddDays(1)).ToString
                                    Loop Until NTSCDate(strDatScad).DayOfWeek <> DayOfWeek.Saturday And NTSCDate(strDatScad).DayOfWeek <> DayOfWeek.Sunday
                                Case "T"
                                    Do
                                        strDatScad = (NTSCDate(strDatScad).AddDays(1)).ToString
                                    Loop Until NTSCDate(strDatScad).DayOfWeek <> DayOfWeek.Sunday

                            End Select

                        Else
                            ' In the midday gap, counting begins at the afternoon start on the
                            ' same date.
                            If dOraScad < dOraIniPom Then
                                dOraScad = dOraIniPom
                                Select Case NTSCStr(dtTabTsla.Rows(0).Item("tb_contfest"))
                                    Case "S"
                                    Case "N"
                                        Do Until NTSCDate(strDatScad).DayOfWeek <> DayOfWeek.Saturday And NTSCDate(strDatScad).DayOfWeek <> DayOfWeek.Sunday
                                            strDatScad = (NTSCDate(strDatScad).AddDays(1)).ToString
                                        Loop
                                    Case "T"
                                        If Weekday(CDate(strDatScad), FirstDayOfWeek.Sunday) = 1 Then
                                            Do
                                                strDatScad = (NTSCDate(strDatScad).AddDays(1)).ToString
                                            Loop Until NTSCDate(strDatScad).DayOfWeek <> DayOfWeek.Sunday
                                        End If

                                End Select

                            ElseIf dOraScad >= dOraIniPom And dOraScad <= dOraFinPom Then
                                'caso già trattato   

                            Else
                                ' After the afternoon shift, counting begins at the next allowed
                                ' day's morning start.
                                dOraScad = dOraIniMat
                                Select Case NTSCStr(dtTabTsla.Rows(0).Item("tb_contfest"))
                                    Case "S"
                                        strDatScad = (NTSCDate(strDatScad).AddDays(1)).ToString
                                    Case "N"
                                        Do
                                            strDatScad = (NTSCDate(strDatScad).AddDays(1)).ToString
                                        Loop Until NTSCDate(strDatScad).DayOfWeek <> DayOfWeek.Saturday And NTSCDate(strDatScad).DayOfWeek <> DayOfWeek.Sunday
                                    Case "T"
                                        Do
                                            strDatScad = (NTSCDate(strDatScad).AddDays(1)).ToString
                                        Loop Until NTSCDate(strDatScad).DayOfWeek <> DayOfWeek.Sunday

                                End Select

                            End If
                        End If

                    End If

                    ' Each pass moves the deadline on by half an hour and uses up half an hour of
                    ' the count, so the count is in hours: 3 hours take 6 passes, and 1.25 hours take
                    ' 3. The body always runs at least once, which is why a zero count is handled
                    ' before this point.
                    Do
                        dOraScad += NTSCDec(0.5)
                        nNumGiorni -= NTSCDec(0.5)

                        ' Shift ends are inclusive, so a deadline can fall exactly on a closing
                        ' time.
                        If dOraScad >= dOraIniMat And dOraScad <= dOraFinMat Then
                            'caso già trattato  
                        Else
                            If dOraIniPom <> 0 Or dOraFinPom <> 0 Then
                                ' A step that lands in the midday gap moves to half an hour past
                                ' the afternoon start, so that half hour is counted inside the
                                ' afternoon shift.
                                If dOraScad < dOraIniPom Then dOraScad = dOraIniPom + NTSCDec(0.5)
                                If Not (dOraScad >= dOraIniPom And dOraScad <= dOraFinPom) Then
                                    ' A step past the afternoon end is counted as the first half
                                    ' hour of the next allowed day's morning.
                                    dOraScad = dOraIniMat + NTSCDec(0.5)
                                    Select Case NTSCStr(dtTabTsla.Rows(0).Item("tb_contfest"))
                                        Case "S"
                                            strDatScad = (NTSCDate(strDatScad).AddDays(1)).ToString
                                        Case "N"
                                            Do
                                                strDatScad = (NTSCDate(strDatScad).AddDays(1)).ToString
                                            Loop Until NTSCDate(strDatScad).DayOfWeek <> DayOfWeek.Saturday And NTSCDate(strDatScad).DayOfWeek <> DayOfWeek.Sunday
                                        Case "T"
                                            Do
                                                strDatScad = (NTSCDate(strDatScad).AddDays(1)).ToString
                                            Loop Until NTSCDate(strDatScad).DayOfWeek <> DayOfWeek.Sunday

                                    End Select

                                End If
                            Else
                                ' With no afternoon shift, an overflowing step becomes half an
                                ' hour past the next allowed day's rounded morning start.
                                dOraScad = NTSCDec(dtTabTsla.Rows(0).Item("tb_dal1"))
                                Select Case dOraScad - Int(dOraScad)
                                    Case 0
                                    Case Is < NTSCDec(0.5)
                                        dOraScad = Int(dOraScad)
                                    Case Else
                                        dOraScad = Int(dOraScad) + NTSCDec(0.5)
                                End Select
                                dOraScad += NTSCDec(0.5)

                                Select Case NTSCStr(dtTabTsla.Rows(0).Item("tb_contfest"))
                                    Case "S"
                                        strDatScad = (NTSCDate(strDatScad).AddDays(1)).ToString
                                    Case "N"
                                        Do
                                            strDatScad = (NTSCDate(strDatScad).AddDays(1)).ToString
                                        Loop Until NTSCDate(strDatScad).DayOfWeek <> DayOfWeek.Saturday And NTSCDate(strDatScad).DayOfWeek <> DayOfWeek.Sunday
                                    Case "T"
                                        Do
                                            strDatScad = (NTSCDate(strDatScad).AddDays(1)).ToString
                                        Loop Until NTSCDate(strDatScad).DayOfWeek <> DayOfWeek.Sunday

                                End Select

                            End If
                        End If

                    Loop Until nNumGiorni <= 0
                    ' If the last step lands on a skipped weekend day, it moves to the next
                    ' allowed day. S allows every day.
                    Select Case NTSCStr(dtTabTsla.Rows(0).Item("tb_contfest"))
                        Case "S"
                        Case "N"
                            Do Until NTSCDate(strDatScad).DayOfWeek <> DayOfWeek.Saturday And NTSCDate(strDatScad).DayOfWeek <> DayOfWeek.Sunday
                                strDatScad = (NTSCDate(strDatScad).AddDays(1)).ToString
                            Loop
                        Case "T"
                            Do Until NTSCDate(strDatScad).DayOfWeek <> DayOfWeek.Sunday
                                strDatScad = (NTSCDate(strDatScad).AddDays(1)).ToString
                            Loop

                    End Select

                End If

                'azzeramento datatables
                dtTabTsla.Clear()
                dtTabTsla.Dispose()

            End If
            ' All arithmetic above works in decimal hours on a half-hour grid. The conversion
            ' runs once, on the final value.
            dOraScad = ConvOra100Ora60(dOraScad)

            'assegna valori alle colonne collegate
            e.Row("op_datscad") = strDatScad
            e.Row("xx_orascad") = dOraScad.ToString

            'valorizzazione valori previous
            strDatchiaPrev = NTSCStr(e.Row("op_datchia"))
            dOrachiaPrev = NTSCDec(e.Row("xx_orachia"))
            lNumcontrPrev = NTSCInt(e.Row("op_numcontr"))
            strPriorPrev = NTSCStr(e.ProposedValue)

        Catch ex As Exception
            Dim strerr As String
            strerr = GestError(ex, Me, "", oApp.InfoError, oApp.ErrorLogFile, True)
        Finally
            ' This also runs on every Exit Sub inside the Try, so the table is released on early
            ' exits too.
            dtTabTsla.Clear()
            dtTabTsla.Dispose()
        End Try
    End Sub

End Class
