' Saves the op_codperv, op_opresp and op_codcena values from the first row of the shared NNCHIAM
' table as settings under BSCSGCHI/RECENT, returning True once all three are written.
Imports SytaVan.CLN__STD
Imports SytaVan.CLA__APP
Partial Public Class CLECSGCHI
    Inherits CLE__BASE
#Region "Dichiarazioni"

#End Region

#Region "Events"

    Public Overridable Function SalvaRecent() As Boolean
        Try
            ' Only row 0 is read, so NNCHIAM must hold at least one row; otherwise the index fails
            ' and control passes to the Catch.
            oCldGchi.SaveSettingBus("BSCSGCHI", "RECENT", ".", "Codperv", CLN__STD.NTSCStr(dsShared.Tables("NNCHIAM").Rows(0).Item("op_codperv")), " ", "NS.", "...", "...")
            oCldGchi.SaveSettingBus("BSCSGCHI", "RECENT", ".", "Opresp", CLN__STD.NTSCStr(dsShared.Tables("NNCHIAM").Rows(0).Item("op_opresp")), " ", "NS.", "...", "...")
            oCldGchi.SaveSettingBus("BSCSGCHI", "RECENT", ".", "CodCena", CLN__STD.NTSCStr(dsShared.Tables("NNCHIAM").Rows(0).Item("op_codcena")), " ", "NS.", "...", "...")
            Return True
        Catch ex As Exception
            ' If GestErrorCallThrow is true, the error is thrown as NTSException; otherwise it is
            ' raised through ThrowRemoteEvent and the function returns False.
            If CLN__STD.GestErrorCallThrow() Then Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
        Return False
    End Function
#End Region
End Class
