' Checks every new or edited row of the shared ATTIVIT table before it is saved, and stamps each
' row that passes. The single method walks the rows in order. At the first rule a row breaks, it
' sends one translated message through ThrowRemoteEvent and returns False, so the caller should
' not go on saving. The rules cover required fields, the planned (ap_) and executed (ac_) operator
' teams, and the link between the executed-activity code and its date. Each team has one main slot
' plus eight support slots. Any exception is passed through GestError and then either rethrown or
' reported, depending on GestErrorCallThrow.
Imports System.Math
Imports System.Data.SqlTypes
Imports System.Data.SqlClient
Partial Public Class CLECSGCHI
    Inherits CLE__BASE
    ''' <summary>
    ''' Returns True only when all selected rows pass. On the first failure it returns False with
    ''' the message already raised, and later rows are left unchecked. Rows checked before the
    ''' failing one have already had the user name and timestamp written at the end of the loop.
    ''' </summary>
    Public Overridable Function AttivitTestPreSalva() As Boolean
        Try
            Dim righe() As DataRow
            Dim i As Integer
            ' Passing Nothing for both filter and sort takes every row in the table's own order.
            ' The state mask keeps only added rows and the current version of modified rows, so
            ' unchanged and deleted rows are never validated or stamped. When there are no such
            ' rows the loop is skipped and the method returns True.
            righe = dsShared.Tables("ATTIVIT").Select(Nothing, Nothing, DataViewRowState.Added Or DataViewRowState.ModifiedCurrent)


            ' Each row runs through the rules in the order written below, so the order of the If
            ' blocks decides which message the user sees when a row breaks several rules at once.
            For i = 0 To righe.Length - 1

                ' Trim makes a subject made only of spaces count as missing, the same as an empty
                ' one.
                If Trim(NTSCStr(righe(i)("ap_oggetto"))) = "" Then
                    Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129472642220497491, "Oggetto attività obbligatorio.")))
                    Return False
                End If
                ' A type code of zero is treated as not filled in.
                If CInt(righe(i)("ap_codtaco")) = 0 Then
                    Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129472642239262534, "Codice tipo attività obbligatorio.")))
                    Return False
                End If
                ' A call type of zero is rejected too. This check runs after the activity type, so
                ' a row missing both reports the activity type first.
                If CInt(righe(i)("ap_codtchi")) = 0 Then
                    Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129472642266712225, "Codice tipo chiamata obbligatorio.")))
                    Return False
                End If

                ' A confirmed activity (ap_confermato = 'S') needs a planned main operator. Any
                ' other value of ap_confermato skips this rule.
                If NTSCStr(righe(i)("ap_confermato")) = "S" And NTSCInt(righe(i)("ap_opinc")) = 0 Then
                    Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130511806813615672, "Se l'attività è confermata è obbligatorio indicare anche l'operatore che dovrà eseguirla")))
                    Return False
                End If

                ' On the planned side, support slots are refused when there is no main operator.
                ' For example, ap_opinc = 0 and ap_opinc4 = 12 makes the bracketed Or true, so the
                ' row is rejected. If all eight support slots are 0, the row passes whatever the
                ' main slot holds.
                If NTSCInt(righe(i)("ap_opinc")) = 0 And (NTSCInt(righe(i)("ap_opinc1")) <> 0 Or NTSCInt(righe(i)("ap_opinc2")) <> 0 Or NTSCInt(righe(i)("ap_opinc3")) <> 0 Or NTSCInt(righe(i)("ap_opinc4")) <> 0 Or NTSCInt(righe(i)("ap_opinc5")) <> 0 Or NTSCInt(righe(i)("ap_opinc6")) <> 0 Or NTSCInt(righe(i)("ap_opinc7")) <> 0 Or NTSCInt(righe(i)("ap_opinc8")) <> 0) Then
                    Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130512742731249798, "Attività prevista: con indicati degli operatori in supporto, l'operatore principale è obbligatorio")))
                    Return False
                End If

                ' The same rule applies to the executed team, read from the ac_ columns. It runs
                ' after the planned check, so a row that breaks both reports only the planned
                ' message.
                If NTSCInt(righe(i)("ac_opinc")) = 0 And (NTSCInt(righe(i)("ac_opinc1")) <> 0 Or NTSCInt(righe(i)("ac_opinc2")) <> 0 Or NTSCInt(righe(i)("ac_opinc3")) <> 0 Or NTSCInt(righe(i)("ac_opinc4")) <> 0 Or NTSCInt(righe(i)("ac_opinc5")) <> 0 Or NTSCInt(righe(i)("ac_opinc6")) <> 0 Or NTSCInt(righe(i)("ac_opinc7")) <> 0 Or NTSCInt(righe(i)("ac_opinc8")) <> 0) Then
                    Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130512773673328592, "Attività eseguita: con indicati degli operatori in supporto, l'operatore principale è obbligatorio")))
                    Return False
                End If
                ' Each planned support slot that is not zero is compared with the main slot and
                ' with the other seven slots. Zero slots are skipped, so several empty slots never
                ' count as a repeat. For example, with ap_opinc = 5 and ap_opinc3 = 5, the first
                ' two blocks pass and the row fails at the first comparison in the ap_opinc3
                ' block. A value repeated between two support slots, such as ap_opinc2 = ap_opinc6
                ' = 7, is caught in the block of the lower slot.
                If NTSCInt(righe(i)("ap_opinc1")) <> 0 Then
                    If NTSCInt(righe(i)("ap_opinc1")) = NTSCInt(righe(i)("ap_opinc")) Or NTSCInt(righe(i)("ap_opinc1")) = NTSCInt(righe(i)("ap_opinc2")) Or NTSCInt(righe(i)("ap_opinc1")) = NTSCInt(righe(i)("ap_opinc3")) Or NTSCInt(righe(i)("ap_opinc1")) = NTSCInt(righe(i)("ap_opinc4")) Or NTSCInt(righe(i)("ap_opinc1")) = NTSCInt(righe(i)("ap_opinc5")) Or NTSCInt(righe(i)("ap_opinc1")) = NTSCInt(righe(i)("ap_opinc6")) Or NTSCInt(righe(i)("ap_opinc1")) = NTSCInt(righe(i)("ap_opinc7")) Or NTSCInt(righe(i)("ap_opinc1")) = NTSCInt(righe(i)("ap_opinc8")) Then
                        Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130512872541424603, "Attività prevista: non è possibile indicare lo stesso operatore più volte (operatore principale e in supporto)")))
                        Return False
                    End If
                End If
                If NTSCInt(righe(i)("ap_opinc2")) <> 0 Then
                    If NTSCInt(righe(i)("ap_opinc2")) = NTSCInt(righe(i)("ap_opinc")) Or NTSCInt(righe(i)("ap_opinc2")) = NTSCInt(righe(i)("ap_opinc1")) Or NTSCInt(righe(i)("ap_opinc2")) = NTSCInt(righe(i)("ap_opinc3")) Or NTSCInt(righe(i)("ap_opinc2")) = NTSCInt(righe(i)("ap_opinc4")) Or NTSCInt(righe(i)("ap_opinc2")) = NTSCInt(righe(i)("ap_opinc5")) Or NTSCInt(righe(i)("ap_opinc2")) = NTSCInt(righe(i)("ap_opinc6")) Or NTSCInt(righe(i)("ap_opinc2")) = NTSCInt(righe(i)("ap_opinc7")) Or NTSCInt(righe(i)("ap_opinc2")) = NTSCInt(righe(i)("ap_opinc8")) Then
                        Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130512872561739720, "Attività prevista: non è possibile indicare lo stesso operatore più volte (operatore principale e in supporto)")))
                        Return False
                    End If
                End If
                If NTSCInt(righe(i)("ap_opinc3")) <> 0 Then
                    If NTSCInt(righe(i)("ap_opinc3")) = NTSCInt(righe(i)("ap_opinc")) Or NTSCInt(righe(i)("ap_opinc3")) = NTSCInt(righe(i)("ap_opinc1")) Or NTSCInt(righe(i)("ap_opinc3")) = NTSCInt(righe(i)("ap_opinc2")) Or NTSCInt(righe(i)("ap_opinc3")) = NTSCInt(righe(i)("ap_opinc4")) Or NTSCInt(righe(i)("ap_opinc3")) = NTSCInt(righe(i)("ap_opinc5")) Or NTSCInt(righe(i)("ap_opinc3")) = NTSCInt(righe(i)("ap_opinc6")) Or NTSCInt(righe(i)("ap_opinc3")) = NTSCInt(righe(i)("ap_opinc7")) Or NTSCInt(righe(i)("ap_opinc3")) = NTSCInt(righe(i)("ap_opinc8")) Then
                        Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130512872592368338, "Attività prevista: non è possibile indicare lo stesso operatore più volte (operatore principale e in supporto)")))
                        Return False
                    End If
                End If
                If NTSCInt(righe(i)("ap_opinc4")) <> 0 Then
                    If NTSCInt(righe(i)("ap_opinc4")) = NTSCInt(righe(i)("ap_opinc")) Or NTSCInt(righe(i)("ap_opinc4")) = NTSCInt(righe(i)("ap_opinc1")) Or NTSCInt(righe(i)("ap_opinc4")) = NTSCInt(righe(i)("ap_opinc2")) Or NTSCInt(righe(i)("ap_opinc4")) = NTSCInt(righe(i)("ap_opinc3")) Or NTSCInt(righe(i)("ap_opinc4")) = NTSCInt(righe(i)("ap_opinc5")) Or NTSCInt(righe(i)("ap_opinc4")) = NTSCInt(righe(i)("ap_opinc6")) Or NTSCInt(righe(i)("ap_opinc4")) = NTSCInt(righe(i)("ap_opinc7")) Or NTSCInt(righe(i)("ap_opinc4")) = NTSCInt(righe(i)("ap_opinc8")) Then
                        Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130512872612527646, "Attività prevista: non è possibile indicare lo stesso operatore più volte (operatore principale e in supporto)")))
                        Return False
                    End If
                End If
                If NTSCInt(righe(i)("ap_opinc5")) <> 0 Then
                    If NTSCInt(righe(i)("ap_opinc5")) = NTSCInt(righe(i)("ap_opinc")) Or NTSCInt(righe(i)("ap_opinc5")) = NTSCInt(righe(i)("ap_opinc1")) Or NTSCInt(righe(i)("ap_opinc5")) = NTSCInt(righe(i)("ap_opinc2")) Or NTSCInt(righe(i)("ap_opinc5")) = NTSCInt(righe(i)("ap_opinc3")) Or NTSCInt(righe(i)("ap_opinc5")) = NTSCInt(righe(i)("ap_opinc4")) Or NTSCInt(righe(i)("ap_opinc5")) = NTSCInt(righe(i)("ap_opinc6")) Or NTSCInt(righe(i)("ap_opinc5")) = NTSCInt(righe(i)("ap_opinc7")) Or NTSCInt(righe(i)("ap_opinc5")) = NTSCInt(righe(i)("ap_opinc8")) Then
                        Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130570554135286860, "Attività prevista: non è possibile indicare lo stesso operatore più volte (operatore principale e in supporto)")))
                        Return False
                    End If
                End If
                If NTSCInt(righe(i)("ap_opinc6")) <> 0 Then
                    If NTSCInt(righe(i)("ap_opinc6")) = NTSCInt(righe(i)("ap_opinc")) Or NTSCInt(righe(i)("ap_opinc6")) = NTSCInt(righe(i)("ap_opinc1")) Or NTSCInt(righe(i)("ap_opinc6")) = NTSCInt(righe(i)("ap_opinc2")) Or NTSCInt(righe(i)("ap_opinc6")) = NTSCInt(righe(i)("ap_opinc3")) Or NTSCInt(righe(i)("ap_opinc6")) = NTSCInt(righe(i)("ap_opinc4")) Or NTSCInt(righe(i)("ap_opinc6")) = NTSCInt(righe(i)("ap_opinc5")) Or NTSCInt(righe(i)("ap_opinc6")) = NTSCInt(righe(i)("ap_opinc7")) Or NTSCInt(righe(i)("ap_opinc6")) = NTSCInt(righe(i)("ap_opinc8")) Then
                        Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130570554135286861, "Attività prevista: non è possibile indicare lo stesso operatore più volte (operatore principale e in supporto)")))
                        Return False
                    End If
                End If
                If NTSCInt(righe(i)("ap_opinc7")) <> 0 Then
                    If NTSCInt(righe(i)("ap_opinc7")) = NTSCInt(righe(i)("ap_opinc")) Or NTSCInt(righe(i)("ap_opinc7")) = NTSCInt(righe(i)("ap_opinc1")) Or NTSCInt(righe(i)("ap_opinc7")) = NTSCInt(righe(i)("ap_opinc2")) Or NTSCInt(righe(i)("ap_opinc7")) = NTSCInt(righe(i)("ap_opinc3")) Or NTSCInt(righe(i)("ap_opinc7")) = NTSCInt(righe(i)("ap_opinc4")) Or NTSCInt(righe(i)("ap_opinc7")) = NTSCInt(righe(i)("ap_opinc5")) Or NTSCInt(righe(i)("ap_opinc7")) = NTSCInt(righe(i)("ap_opinc6")) Or NTSCInt(righe(i)("ap_opinc7")) = NTSCInt(righe(i)("ap_opinc8")) Then
                        Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130570554135286862, "Attività prevista: non è possibile indicare lo stesso operatore più volte (operatore principale e in supporto)")))
                        Return False
                    End If
                End If
                ' The last slot is compared with the main slot and all seven earlier slots. Any
                ' repeat between slot 8 and an earlier support slot has already been caught in
                ' that earlier slot's block. So at this point only a clash with the main operator
                ' can still fail.
                If NTSCInt(righe(i)("ap_opinc8")) <> 0 Then
                    If NTSCInt(righe(i)("ap_opinc8")) = NTSCInt(righe(i)("ap_opinc")) Or NTSCInt(righe(i)("ap_opinc8")) = NTSCInt(righe(i)("ap_opinc1")) Or NTSCInt(righe(i)("ap_opinc8")) = NTSCInt(righe(i)("ap_opinc2")) Or NTSCInt(righe(i)("ap_opinc8")) = NTSCInt(righe(i)("ap_opinc3")) Or NTSCInt(righe(i)("ap_opinc8")) = NTSCInt(righe(i)("ap_opinc4")) Or NTSCInt(righe(i)("ap_opinc8")) = NTSCInt(righe(i)("ap_opinc5")) Or NTSCInt(righe(i)("ap_opinc8")) = NTSCInt(righe(i)("ap_opinc6")) Or NTSCInt(righe(i)("ap_opinc8")) = NTSCInt(righe(i)("ap_opinc7")) Then
                        Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130570554135286863, "Attività prevista: non è possibile indicare lo stesso operatore più volte (operatore principale e in supporto)")))
                        Return False
                    End If
                End If

                ' The executed team (ac_ columns) gets the same eight pairwise checks as the
                ' planned team, with its own messages. The two teams are checked independently, so
                ' the same operator may appear once in each.
                If NTSCInt(righe(i)("ac_opinc1")) <> 0 Then
                    If NTSCInt(righe(i)("ac_opinc1")) = NTSCInt(righe(i)("ac_opinc")) Or NTSCInt(righe(i)("ac_opinc1")) = NTSCInt(righe(i)("ac_opinc2")) Or NTSCInt(righe(i)("ac_opinc1")) = NTSCInt(righe(i)("ac_opinc3")) Or NTSCInt(righe(i)("ac_opinc1")) = NTSCInt(righe(i)("ac_opinc4")) Or NTSCInt(righe(i)("ac_opinc1")) = NTSCInt(righe(i)("ac_opinc5")) Or NTSCInt(righe(i)("ac_opinc1")) = NTSCInt(righe(i)("ac_opinc6")) Or NTSCInt(righe(i)("ac_opinc1")) = NTSCInt(righe(i)("ac_opinc7")) Or NTSCInt(righe(i)("ac_opinc1")) = NTSCInt(righe(i)("ac_opinc8")) Then
                        Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130512872770510972, "Attività eseguita: non è possibile indicare lo stesso operatore più volte (operatore principale e in supporto)")))
                        Return False
                    End If
                End If
                If NTSCInt(righe(i)("ac_opinc2")) <> 0 Then
                    If NTSCInt(righe(i)("ac_opinc2")) = NTSCInt(righe(i)("ac_opinc")) Or NTSCInt(righe(i)("ac_opinc2")) = NTSCInt(righe(i)("ac_opinc1")) Or NTSCInt(righe(i)("ac_opinc2")) = NTSCInt(righe(i)("ac_opinc3")) Or NTSCInt(righe(i)("ac_opinc2")) = NTSCInt(righe(i)("ac_opinc4")) Or NTSCInt(righe(i)("ac_opinc2")) = NTSCInt(righe(i)("ac_opinc5")) Or NTSCInt(righe(i)("ac_opinc2")) = NTSCInt(righe(i)("ac_opinc6")) Or NTSCInt(righe(i)("ac_opinc2")) = NTSCInt(righe(i)("ac_opinc7")) Or NTSCInt(righe(i)("ac_opinc2")) = NTSCInt(righe(i)("ac_opinc8")) Then
                        Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130512872841768986, "Attività eseguita: non è possibile indicare lo stesso operatore più volte (operatore principale e in supporto)")))
                        Return False
                    End If
                End If
                If NTSCInt(righe(i)("ac_opinc3")) <> 0 Then
                    If NTSCInt(righe(i)("ac_opinc3")) = NTSCInt(righe(i)("ac_opinc")) Or NTSCInt(righe(i)("ac_opinc3")) = NTSCInt(righe(i)("ac_opinc1")) Or NTSCInt(righe(i)("ac_opinc3")) = NTSCInt(righe(i)("ac_opinc2")) Or NTSCInt(righe(i)("ac_opinc3")) = NTSCInt(righe(i)("ac_opinc4")) Or NTSCInt(righe(i)("ac_opinc3")) = NTSCInt(righe(i)("ac_opinc5")) Or NTSCInt(righe(i)("ac_opinc3")) = NTSCInt(righe(i)("ac_opinc6")) Or NTSCInt(righe(i)("ac_opinc3")) = NTSCInt(righe(i)("ac_opinc7")) Or NTSCInt(righe(i)("ac_opinc3")) = NTSCInt(righe(i)("ac_opinc8")) Then
                        Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130512872862394785, "Attività eseguita: non è possibile indicare lo stesso operatore più volte (operatore principale e in supporto)")))
                        Return False
                    End If
                End If
                If NTSCInt(righe(i)("ac_opinc4")) <> 0 Then
                    If NTSCInt(righe(i)("ac_opinc4")) = NTSCInt(righe(i)("ac_opinc")) Or NTSCInt(righe(i)("ac_opinc4")) = NTSCInt(righe(i)("ac_opinc1")) Or NTSCInt(righe(i)("ac_opinc4")) = NTSCInt(righe(i)("ac_opinc2")) Or NTSCInt(righe(i)("ac_opinc4")) = NTSCInt(righe(i)("ac_opinc3")) Or NTSCInt(righe(i)("ac_opinc4")) = NTSCInt(righe(i)("ac_opinc5")) Or NTSCInt(righe(i)("ac_opinc4")) = NTSCInt(righe(i)("ac_opinc6")) Or NTSCInt(righe(i)("ac_opinc4")) = NTSCInt(righe(i)("ac_opinc7")) Or NTSCInt(righe(i)("ac_opinc4")) = NTSCInt(righe(i)("ac_opinc8")) Then
                        Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130512872879583882, "Attività eseguita: non è possibile indicare lo stesso operatore più volte (operatore principale e in supporto)")))
                        Return False
                    End If
                End If
                If NTSCInt(righe(i)("ac_opinc5")) <> 0 Then
                    If NTSCInt(righe(i)("ac_opinc5")) = NTSCInt(righe(i)("ac_opinc")) Or NTSCInt(righe(i)("ac_opinc5")) = NTSCInt(righe(i)("ac_opinc1")) Or NTSCInt(righe(i)("ac_opinc5")) = NTSCInt(righe(i)("ac_opinc2")) Or NTSCInt(righe(i)("ac_opinc5")) = NTSCInt(righe(i)("ac_opinc3")) Or NTSCInt(righe(i)("ac_opinc5")) = NTSCInt(righe(i)("ac_opinc4")) Or NTSCInt(righe(i)("ac_opinc5")) = NTSCInt(righe(i)("ac_opinc6")) Or NTSCInt(righe(i)("ac_opinc5")) = NTSCInt(righe(i)("ac_opinc7")) Or NTSCInt(righe(i)("ac_opinc5")) = NTSCInt(righe(i)("ac_opinc8")) Then
                        Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130570552543363909, "Attività eseguita: non è possibile indicare lo stesso operatore più volte (operatore principale e in supporto)")))
                        Return False
                    End If
                End If
                If NTSCInt(righe(i)("ac_opinc6")) <> 0 Then
                    If NTSCInt(righe(i)("ac_opinc6")) = NTSCInt(righe(i)("ac_opinc")) Or NTSCInt(righe(i)("ac_opinc6")) = NTSCInt(righe(i)("ac_opinc1")) Or NTSCInt(righe(i)("ac_opinc6")) = NTSCInt(righe(i)("ac_opinc2")) Or NTSCInt(righe(i)("ac_opinc6")) = NTSCInt(righe(i)("ac_opinc3")) Or NTSCInt(righe(i)("ac_opinc6")) = NTSCInt(righe(i)("ac_opinc4")) Or NTSCInt(righe(i)("ac_opinc6")) = NTSCInt(righe(i)("ac_opinc5")) Or NTSCInt(righe(i)("ac_opinc6")) = NTSCInt(righe(i)("ac_opinc7")) Or NTSCInt(righe(i)("ac_opinc6")) = NTSCInt(righe(i)("ac_opinc8")) Then
                        Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130570552543363908, "Attività eseguita: non è possibile indicare lo stesso operatore più volte (operatore principale e in supporto)")))
                        Return False
                    End If
                End If

                ' Slots 7 and 8 complete the executed checks in the same way as on the planned
                ' side.
                If NTSCInt(righe(i)("ac_opinc7")) <> 0 Then
                    If NTSCInt(righe(i)("ac_opinc7")) = NTSCInt(righe(i)("ac_opinc")) Or NTSCInt(righe(i)("ac_opinc7")) = NTSCInt(righe(i)("ac_opinc1")) Or NTSCInt(righe(i)("ac_opinc7")) = NTSCInt(righe(i)("ac_opinc2")) Or NTSCInt(righe(i)("ac_opinc7")) = NTSCInt(righe(i)("ac_opinc3")) Or NTSCInt(righe(i)("ac_opinc7")) = NTSCInt(righe(i)("ac_opinc4")) Or NTSCInt(righe(i)("ac_opinc7")) = NTSCInt(righe(i)("ac_opinc5")) Or NTSCInt(righe(i)("ac_opinc7")) = NTSCInt(righe(i)("ac_opinc6")) Or NTSCInt(righe(i)("ac_opinc7")) = NTSCInt(righe(i)("ac_opinc8")) Then
                        Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130570552543363907, "Attività eseguita: non è possibile indicare lo stesso operatore più volte (operatore principale e in supporto)")))
                        Return False
                    End If
                End If
                If NTSCInt(righe(i)("ac_opinc8")) <> 0 Then
                    If NTSCInt(righe(i)("ac_opinc8")) = NTSCInt(righe(i)("ac_opinc")) Or NTSCInt(righe(i)("ac_opinc8")) = NTSCInt(righe(i)("ac_opinc1")) Or NTSCInt(righe(i)("ac_opinc8")) = NTSCInt(righe(i)("ac_opinc2")) Or NTSCInt(righe(i)("ac_opinc8")) = NTSCInt(righe(i)("ac_opinc3")) Or NTSCInt(righe(i)("ac_opinc8")) = NTSCInt(righe(i)("ac_opinc4")) Or NTSCInt(righe(i)("ac_opinc8")) = NTSCInt(righe(i)("ac_opinc5")) Or NTSCInt(righe(i)("ac_opinc8")) = NTSCInt(righe(i)("ac_opinc6")) Or NTSCInt(righe(i)("ac_opinc8")) = NTSCInt(righe(i)("ac_opinc7")) Then
                        Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130570552476512532, "Attività eseguita: non è possibile indicare lo stesso operatore più volte (operatore principale e in supporto)")))
                        Return False
                    End If
                End If
                ' When xx_prevcons is 'N', the row must carry a nonzero ac_codattc, which marks it
                ' as executed, or it is refused. Any other value of xx_prevcons lets ac_codattc
                ' stay 0.
                If NTSCStr(righe(i)("xx_prevcons")) = "N" And NTSCInt(righe(i)("ac_codattc")) = 0 Then
                    Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130499015953630243, "Il tipo di attività non è di tipo 'Previsionale', per cui l'attività deve essere dichiarata come 'Eseguita'")))
                    Return False
                End If

                ' A nonzero ac_codattc makes ac_dataesec required. The value is converted to text
                ' and trimmed, and an empty result is rejected.
                If NTSCInt(righe(i)("ac_codattc")) <> 0 Then
                    If Trim(NTSCStr(righe(i)("ac_dataesec"))) = "" Then
                        Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130498999320463132, "Data attività eseguita obbligatorio.")))
                        Return False
                    End If
                End If
                ' Only a row that passed every rule reaches this point and has the current user's
                ' name written into ap_opnome and the time into ap_ultagg. The selected rows
                ' belong to the table itself, so these values go straight into dsShared.
                righe(i)("ap_opnome") = oApp.User.Nome
                ' Now is read separately for each row, so rows stamped in the same save can carry
                ' slightly different times.
                righe(i)("ap_ultagg") = Now

            Next


            ' Reached only when every selected row passed, or when there were none.
            Return True
        Catch ex As Exception
            ' GestErrorCallThrow chooses how an error leaves the method. It either goes out as an
            ' NTSException carrying the GestError result, or as a remote event with the same text
            ' followed by False, which matches how validation failures are reported.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me))
            Else
                Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
                Return False
            End If
        End Try
    End Function

End Class
