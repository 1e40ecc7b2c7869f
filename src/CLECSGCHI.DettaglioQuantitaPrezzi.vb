' Column-changing handlers keep quantity, price and value consistent on a DataRow for two parallel
' column sets, one prefixed apd_ and one prefixed acd_. Each quantity handler checks entries on
' rows of type 'O' as hours and minutes, converts them and stores the result in the real quantity
' column. It then recomputes the value as quantity times price; price handlers recompute it from
' the proposed price. Quantity handlers also seed the billed quantity while it is still zero,
' depending on the tipoadde column and the nnp_fattantic flag in the shared NNCHIAM table.
' Rejected entries are reported through ThrowRemoteEvent and cancelled by writing the column's
' current value back into ProposedValue.
Option Strict Off
Option Explicit On
Imports SytaVan.CLN__STD
Imports SytaVan.CLE__STD
Imports System.Math

Partial Public Class CLECSGCHI
	Inherits CLE__BASE
	
	''' <summary>
	''' Handles edits to xx_quant: the normalised figure goes into apd_quant, apd_valore is
	''' recomputed, and an empty billed quantity may be seeded from the entry.
	''' </summary>
	Public Overridable Sub AttivitdBeforeColUpdate_xx_quant(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
		Dim bOk As Boolean = True
		Dim strQtaFormattata As String = ""
		Dim strMsg As String = ""
		Try
			
			If NTSCStr(e.Row("apd_tiporiga")) = "O" Then
				
				strQtaFormattata = Format(e.ProposedValue, oApp.FormatQta)
				
				' Reads the last three characters of the formatted text as an integer; they must
				' lie in 0..590 and end in '0'. With a three-decimal format, 2.45 gives text
				' ending '450' and passes, 2.75 gives '750' and fails, and 2.455 fails on its last
				' digit.
				Dim minuti As Integer = NTSCInt(Right(strQtaFormattata, 3))
				If minuti >= 0 And minuti <= 590 Then
					If Right(strQtaFormattata, 1) <> "0" Then
						bOk = False
					End If
				Else
					bOk = False
				End If
				If bOk Then
					' Only accepted values reach ConvOra60Ora100, with oApp.NDecSuTempiDiba as the
					' decimal count; apd_quant holds that result, not the typed figure.
					e.Row("apd_quant") = ConvOra60Ora100(NTSCDec(e.ProposedValue), oApp.NDecSuTempiDiba)
				Else
					strMsg = "Attenzione!" & ControlChars.CrLf & _
								 "Se il tipo riga indicato è '|" & DecodificaTipoRiga(NTSCStr(e.Row("APD_TIPORIGA"))) & "|'" & ControlChars.CrLf & _
								 "i minuti devono essere compresi fra 0 e 59."
					ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129473349763005640, strMsg)))
					' Writing the row's current value back as ProposedValue cancels the edit, and
					' Exit Sub leaves apd_quant and both values untouched.
					e.ProposedValue = e.Row(e.Column.ColumnName)
					Exit Sub
				End If
			Else
				
				e.Row("apd_quant") = NTSCDec(e.ProposedValue)
				
			End If
			
			' Runs after apd_quant is set, so the value uses the new quantity, which on 'O' rows
			' is the converted one.
			e.Row("apd_valore") = NTSCDec(e.Row("apd_quant")) * NTSCDec(e.Row("apd_prezzo"))
			
			' A billed quantity already present is never overwritten; only a nonzero entry on a
			' row whose apd_quantfa is zero seeds it. The seed is ProposedValue as typed, so on
			' 'O' rows it is the unconverted figure.
			If NTSCDec(e.ProposedValue) <> 0 And NTSCDec(e.Row("apd_quantfa")) = 0 Then
				Dim strTipoadde As String = NTSCStr(e.Row("apd_tipoadde"))
				' For P and Q the billed value is rounded with ArrDbl to oCldGchi.TrovaNdec(0)
				' decimals. It reads apd_quantfa after xx_quantfa has been written.
				If strTipoadde = "P" OrElse strTipoadde = "Q" Then
					e.Row("xx_quantfa") = NTSCDec(e.ProposedValue)
					e.Row("apd_valorefa") = ArrDbl(NTSCDec(e.Row("apd_quantfa")) * NTSCDec(e.Row("apd_prezzofa")), oCldGchi.TrovaNdec(0))
				ElseIf strTipoadde = "R" Then
					' For R the outcome depends on nnp_fattantic in the first row of the shared
					' NNCHIAM table. Any non-empty flag copies the quantity, and the billed value
					' is recomputed without rounding unless the flag is 'S'. If the table has no
					' row, the lookup throws into the handler below.
					If NTSCStr(dsShared.Tables("NNCHIAM").Rows(0).Item("nnp_fattantic")) <> "" Then
						e.Row("xx_quantfa") = NTSCDec(e.ProposedValue)
					End If
					If NTSCStr(dsShared.Tables("NNCHIAM").Rows(0).Item("nnp_fattantic")) <> "S" Then
						e.Row("apd_valorefa") = NTSCDec(e.Row("apd_quantfa")) * NTSCDec(e.Row("apd_prezzofa"))
					End If
				End If
			End If
			
		Catch ex As Exception
            ' Errors are rethrown as NTSException when GestErrorCallThrow asks for it; otherwise
            ' they are raised as a remote event. Every handler here ends this way.
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, ""))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "")))
		End Try
	End Sub
	
	''' <summary>
	''' The row still holds the old price while the edit is pending, so the value is built from
	''' apd_quant and the proposed price.
	''' </summary>
	Public Overridable Sub AttivitdBeforeColUpdate_apd_prezzo(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
		Try
			
			e.Row("APD_VALORE") = NTSCDec(e.Row("APD_QUANT")) * NTSCDec(e.ProposedValue)
			
		Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, ""))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "")))
		End Try
	End Sub
	
	''' <summary>
	''' Billed-side mirror of the quantity handler, with the same 'O' check and conversion. The
	''' result is stored in apd_quantfa and apd_valorefa is recomputed unrounded; the regular
	''' quantity is not touched.
	''' </summary>
	Public Overridable Sub AttivitdBeforeColUpdate_xx_quantfa(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
		Dim bOk As Boolean = True
		Dim strQtaFormattata As String = ""


Try
			
			If NTSCStr(e.Row("apd_tiporiga")) = "O" Then
				
				strQtaFormattata = Format(e.ProposedValue, oApp.FormatQta)
				
				Dim minuti As Integer = NTSCInt(Right(strQtaFormattata, 3))
				If minuti >= 0 And minuti <= 590 Then
					If Right(strQtaFormattata, 1) <> "0" Then
						bOk = False
					End If
				Else
					bOk = False
				End If
				If bOk Then
					e.Row("apd_quantfa") = ConvOra60Ora100(NTSCDec(e.ProposedValue), oApp.NDecSuTempiDiba)
				Else
					ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130441165478980298, "Attenzione!" & ControlChars.CrLf & _
										"Se il tipo riga indicato è '|" & DecodificaTipoRiga(NTSCStr(e.Row("APD_TIPORIGA"))) & "|'" & ControlChars.CrLf & _
										"i minuti devono essere compresi fra 0 e 59.")))
					' Rejection cancels the edit the same way and leaves apd_valorefa as it was.
					e.ProposedValue = e.Row(e.Column.ColumnName)
					Exit Sub
				End If
			Else
				
				e.Row("apd_quantfa") = NTSCDec(e.ProposedValue)
				
			End If
			
			e.Row("apd_valorefa") = NTSCDec(e.Row("apd_quantfa")) * NTSCDec(e.Row("apd_prezzofa"))
			
		Catch ex As Exception
			
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, ""))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "")))
			
		End Try
	End Sub
	
    ''' <summary>
    ''' apd_valorefa is apd_quantfa times the proposed billed price, e.g. 3 × 12.50 = 37.50.
    ''' </summary>
    Public Overridable Sub AttivitdBeforeColUpdate_apd_prezzofa(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Try
            e.Row("APD_VALOREFA") = NTSCDec(e.Row("APD_QUANTFA")) * NTSCDec(e.ProposedValue)

        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, ""))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "")))
        End Try
    End Sub

    Public Overridable Sub AttivitdBeforeColUpdate_acd_tipoadde(ByVal sender As Object, _
                                                                ByVal e As System.Data.DataColumnChangeEventArgs)
        Try
            ' The row still carries the old acd_tipoadde here, so the new type is passed
            ' explicitly together with the row and the 'acd_' column prefix.
            AttivitdCalcolaPrezzoValore(NTSCStr(e.ProposedValue), e.Row, "acd_")
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, ""))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "")))
        End Try
    End Sub


    ''' <summary>
    ''' Same logic as the xx_quant handler, applied to the acd_ columns: xxx_quant is normalised
    ''' into acd_quant, acd_valore is recomputed, and an empty acd_quantfa may be seeded through
    ''' xxx_quantfa.
    ''' </summary>
    Public Overridable Sub AttivitdBeforeColUpdate_xxx_quant(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim bOk As Boolean = True
        Dim strQtaFormattata As String = ""
        Dim strMsg As String = ""
        Try

            If NTSCStr(e.Row("acd_tiporiga")) = "O" Then

                strQtaFormattata = Format(e.ProposedValue, oApp.FormatQta)

                Dim minuti As Integer = NTSCInt(Right(strQtaFormattata, 3))
                If minuti >= 0 And minuti <= 590 Then
                    If Right(strQtaFormattata, 1) <> "0" Then
                        bOk = False
                    End If
                Else
                    bOk = False
                End If
                If bOk Then
                    e.Row("acd_quant") = ConvOra60Ora100(NTSCDec(e.ProposedValue), oApp.NDecSuTempiDiba)
                Else
                    strMsg = "Attenzione!" & ControlChars.CrLf & _
                                 "Se il tipo riga indicato è '|" & DecodificaTipoRiga(NTSCStr(e.Row("ACD_TIPORIGA"))) & "|'" & ControlChars.CrLf & _
                                 "i minuti devono essere compresi fra 0 e 59."
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130438645996887480, strMsg)))
                    e.ProposedValue = e.Row(e.Column.ColumnName)
                    Exit Sub
                End If
            Else

                e.Row("acd_quant") = NTSCDec(e.ProposedValue)

            End If

            e.Row("acd_valore") = NTSCDec(e.Row("acd_quant")) * NTSCDec(e.Row("acd_prezzo"))

            If NTSCDec(e.ProposedValue) <> 0 And NTSCDec(e.Row("acd_quantfa")) = 0 Then
                Dim strTipoadde As String = NTSCStr(e.Row("acd_tipoadde"))
                ' As on the apd_ side, the P/Q value is rounded while the R value is not.
                If strTipoadde = "P" OrElse strTipoadde = "Q" Then
                    e.Row("xxx_quantfa") = NTSCDec(e.ProposedValue)
                    e.Row("acd_valorefa") = ArrDbl(NTSCDec(e.Row("acd_quantfa")) * NTSCDec(e.Row("acd_prezzofa")), oCldGchi.TrovaNdec(0))
                ElseIf strTipoadde = "R" Then
                    If NTSCStr(dsShared.Tables("NNCHIAM").Rows(0).Item("nnp_fattantic")) <> "" Then
                        e.Row("xxx_quantfa") = NTSCDec(e.ProposedValue)
                    End If
                    If NTSCStr(dsShared.Tables("NNCHIAM").Rows(0).Item("nnp_fattantic")) <> "S" Then
                        e.Row("acd_valorefa") = NTSCDec(e.Row("acd_quantfa")) * NTSCDec(e.Row("acd_prezzofa"))
                    End If
                End If
            End If

        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, ""))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "")))
        End Try
    End Sub

    Public Overridable Sub AttivitdBeforeColUpdate_acd_prezzo(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Try

            e.Row("acd_VALORE") = NTSCDec(e.Row("acd_QUANT")) * NTSCDec(e.ProposedValue)

        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, ""))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "")))
        End Try
    End Sub


    ''' <summary>
    ''' Billed quantity entry for acd_ rows, checked with the same minutes test and stored in
    ''' acd_quantfa.
    ''' </summary>
    Public Overridable Sub AttivitdBeforeColUpdate_xxx_quantfa(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim bOk As Boolean = True
        Dim strQtaFormattata As String = ""
        Dim strMsg As String = ""


        Try

            If NTSCStr(e.Row("acd_tiporiga")) = "O" Then

                strQtaFormattata = Format(e.ProposedValue, oApp.FormatQta)

                Dim minuti As Integer = NTSCInt(Right(strQtaFormattata, 3))
                If minuti >= 0 And minuti <= 590 Then
                    If Right(strQtaFormattata, 1) <> "0" Then
                        bOk = False
                    End If
                Else
                    bOk = False
                End If
                If bOk Then
                    e.Row("acd_quantfa") = ConvOra60Ora100(NTSCDec(e.ProposedValue), oApp.NDecSuTempiDiba)
                Else
                    strMsg = "Attenzione!" & ControlChars.CrLf & _
                            "Se il tipo riga indicato è '|" & DecodificaTipoRiga(NTSCStr(e.Row("ACD_TIPORIGA"))) & "|'" & ControlChars.CrLf & _
                            "la quantità fatturazione deve riferirsi all'ora o frazione di ora in formato decimale."

                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130438648452426738, strMsg)))
                    e.ProposedValue = e.Row(e.Column.ColumnName)
                    Exit Sub
                End If
            Else

                e.Row("acd_quantfa") = NTSCDec(e.ProposedValue)

            End If

            ' Recomputed without rounding, unlike the P/Q seeding path in the quantity handler.
            e.Row("acd_valorefa") = NTSCDec(e.Row("acd_quantfa")) * NTSCDec(e.Row("acd_prezzofa"))

        Catch ex As Exception

            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, ""))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "")))

        End Try
    End Sub

    ''' <summary>
    ''' The row still holds the old billed price during the edit, so the proposed price is used.
    ''' </summary>
    Public Overridable Sub AttivitdBeforeColUpdate_acd_prezzofa(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Try
            e.Row("acd_VALOREFA") = NTSCDec(e.Row("acd_QUANTFA")) * NTSCDec(e.ProposedValue)

        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, ""))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "")))
        End Try
    End Sub

End Class
