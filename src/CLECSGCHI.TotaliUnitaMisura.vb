' Totals the activity/consumption rows and spare-part rows held in the shared dataset, grouping
' each row's value by percentage rate to derive the taxable total, the tax and the grand total,
' and loads the unit-of-measure list for the current company. Both methods delegate lookups to
' oCldGchi and expect dsShared to be filled beforehand. On error they either rethrow or raise a
' remote event, depending on GestErrorCallThrow.
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient

Imports Microsoft.VisualBasic

Imports SytaVan.CLN__STD

Partial Public Class CLECSGCHI
    Inherits CLE__BASE

    ''' <summary>
    ''' Adds onto the ByRef totals without resetting them, so callers should pass zeros. Returns
    ''' False when an error is reported as an event rather than thrown.
    ''' </summary>
    Public Overridable Function CalcolaTotaleConsAtt(ByRef dTotale As Decimal, ByRef dTotIva As Decimal, ByRef dTotConIva As Decimal) As Boolean
        ' Parallel lists: index i of the rate list matches index i of the totals list.
        Dim oListAliquote As New List(Of Decimal)
        Dim oListTotali As New List(Of Decimal)
        Dim nIndex As Integer = 0
        Dim dAliquota As Decimal = 0
        ' -1 is the sentinel checked below. Any other value from the header lookup overrides
        ' per-article rates for every row.
        Dim dAliquotaLead As Decimal = -1
        Try

            ' Only the first NNCHIAM row is read, and an empty table ends in the catch.
            Dim oRowChiamata As DataRow = dsShared.Tables("NNCHIAM").Rows(0)
            'Controllo se esiste un'aliquota non legata all'articolo
            Call oCldGchi.GetAliquotaLead(NTSCStr(oRowChiamata("codditt")), NTSCInt(oRowChiamata("op_codlead")), dAliquotaLead)
            If dAliquotaLead <> -1 Then
                dAliquota = dAliquotaLead
            End If
            Dim oRowAttConsCD As DataRow
            For Each oRowAttConsCD In dsShared.Tables("ATTCONSCD").Rows
                dTotale = dTotale + NTSCDec(oRowAttConsCD("acd_valorefa"))
                'Righe senza aliquota di testa
                If dAliquotaLead = -1 Then
                    'Ricarico l'aliquota dell'articolo
                    Call oCldGchi.GetAliquotaArticolo(NTSCStr(oRowAttConsCD("codditt")), NTSCStr(oRowAttConsCD("acd_codart")), dAliquota)
                End If
                ' Decimal equality is used here, so 22 and 22.00 fall into the same bucket.
                nIndex = oListAliquote.IndexOf(dAliquota)
                If nIndex = -1 Then
                    oListAliquote.Add(dAliquota)
                    oListTotali.Add(NTSCDec(oRowAttConsCD("acd_valorefa")))
                Else
                    oListTotali(nIndex) = oListTotali(nIndex) + NTSCDec(oRowAttConsCD("acd_valorefa"))
                End If
            Next
            Dim oRowRicambi As DataRow
            For Each oRowRicambi In dsShared.Tables("NNRICAMBI").Rows
                dTotale = dTotale + NTSCDec(oRowRicambi("ri_valorefa"))
                'Righe senza aliquota di testa
                If dAliquotaLead = -1 Then
                    'Ricarico l'aliquota dell'articolo
                    Call oCldGchi.GetAliquotaArticolo(NTSCStr(oRowRicambi("codditt")), NTSCStr(oRowRicambi("ri_codart")), dAliquota)
                End If
                nIndex = oListAliquote.IndexOf(dAliquota)
                If nIndex = -1 Then
                    oListAliquote.Add(dAliquota)
                    oListTotali.Add(NTSCDec(oRowRicambi("ri_valorefa")))
                Else
                    oListTotali(nIndex) = oListTotali(nIndex) + NTSCDec(oRowRicambi("ri_valorefa"))
                End If
            Next

            ' Example: 100 at rate 22 and 50 at rate 10 give 22 + 5 = 27 tax, and a grand total of
            ' 150 + 27 = 177.
            For I As Integer = 0 To oListTotali.Count - 1
                dTotIva = dTotIva + (oListTotali(I) * (oListAliquote(I) / 100))
            Next
            dTotConIva = dTotale + dTotIva
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() = True Then
                ' Lancio eccezzione per bolla al livello superiore
                Throw New NTSException(GestError(ex, Me))
            Else
                Call ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
            End If
        End Try



    End Function

    Public Overridable Function CaricaUnMis() As DataTable
        Dim dtRis As New DataTable
        Try
            Call oCldGchi.CaricaUmMis(Me.strDittaCorrente, dtRis)
            Return dtRis
        Catch ex As Exception
            If GestErrorCallThrow() = True Then
                ' Lancio eccezzione per bolla al livello superiore
                Throw New NTSException(GestError(ex, Me))
            Else
                Call ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
                ' Nothing is returned only when the error is raised as an event instead of thrown.
                Return Nothing
            End If
        End Try
    End Function
End Class
