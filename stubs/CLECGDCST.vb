' Stand-in for the ERP host: the credit check on a customer account (credit limit, unpaid and overdue items).
''' <summary>What the credit check is asked to do, and on which account.</summary>
Public Class CLE__DCST
    Public lConto As Integer = 0
    Public nEscomp As Integer = 0
    Public strData As String = ""
    Public bControllaFido As Boolean = False
    Public bControllaInsoluti As Boolean = False
    Public bStatPagamenti As Boolean = False
    Public bOpendoc As Boolean = False
    Public bBlocca As Boolean = False
    Public bVisForm As Boolean = False
    Public bVismess As Boolean = False
End Class

Public Class CLECGDCST
    Inherits CLE__BASE

    Public oDcst As New CLE__DCST

    ''' <summary>Checks oDcst.lConto: open items (SCADENZE not paid) against an_fido (0 = no limit), unpaid items, overdue items at strData; messages go out as events; False when bBlocca and a check fails.</summary>
    Public Function Esegui(ByVal strDitta As String) As Boolean
        Try
            Dim dttConto As DataTable = ocldBase.OpenRecordset("SELECT an_descr1, an_fido FROM ANAGRA WHERE codditt = @p0 AND an_conto = @p1", strDitta, oDcst.lConto)
            If dttConto.Rows.Count = 0 Then Return True
            Dim strConto As String = oDcst.lConto & " " & NTSCStr(dttConto.Rows(0)("an_descr1"))
            Dim dFido As Decimal = NTSCDec(dttConto.Rows(0)("an_fido"))
            Dim bSuperato As Boolean = False

            If oDcst.bControllaFido AndAlso dFido <> 0 Then
                Dim dEsposto As Decimal = NTSCDec(ocldBase.OpenRecordset("SELECT SUM(sc_importo) FROM SCADENZE WHERE codditt = @p0 AND sc_conto = @p1 AND sc_pagato <> 'S'", strDitta, oDcst.lConto).Rows(0)(0))
                If dEsposto > dFido Then
                    bSuperato = True
                    Messaggio(oApp.Tr(Me, 1, "Conto |" & strConto & "|: fido superato (esposizione |" & dEsposto.ToString(oApp.FormatImporti) & "|, fido |" & dFido.ToString(oApp.FormatImporti) & "|)"))
                End If
            End If

            If oDcst.bControllaInsoluti Then
                Dim dttIns As DataTable = ocldBase.OpenRecordset("SELECT COUNT(*), SUM(sc_importo) FROM SCADENZE WHERE codditt = @p0 AND sc_conto = @p1 AND sc_insoluto = 'S' AND sc_pagato <> 'S'", strDitta, oDcst.lConto)
                If NTSCInt(dttIns.Rows(0)(0)) > 0 Then
                    bSuperato = True
                    Messaggio(oApp.Tr(Me, 2, "Conto |" & strConto & "|: |" & NTSCInt(dttIns.Rows(0)(0)) & "| insoluti per |" & NTSCDec(dttIns.Rows(0)(1)).ToString(oApp.FormatImporti) & "|"))
                End If
            End If

            If oDcst.bStatPagamenti Then
                Dim dttScad As DataTable = ocldBase.OpenRecordset("SELECT COUNT(*), SUM(sc_importo) FROM SCADENZE WHERE codditt = @p0 AND sc_conto = @p1 AND sc_insoluto <> 'S' AND sc_pagato <> 'S' AND sc_datsca < @p2", strDitta, oDcst.lConto, NTSCDate(oDcst.strData).Date)
                If NTSCInt(dttScad.Rows(0)(0)) > 0 Then
                    Messaggio(oApp.Tr(Me, 3, "Conto |" & strConto & "|: |" & NTSCInt(dttScad.Rows(0)(0)) & "| scadenze non pagate al |" & oDcst.strData & "| per |" & NTSCDec(dttScad.Rows(0)(1)).ToString(oApp.FormatImporti) & "|"))
                End If
            End If

            Return Not (bSuperato AndAlso oDcst.bBlocca)
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            Return False
        End Try
    End Function

    Private Sub Messaggio(ByVal strTesto As String)
        If oDcst.bVismess Then ThrowRemoteEvent(New NTSEventArgs("", strTesto))
    End Sub
End Class
