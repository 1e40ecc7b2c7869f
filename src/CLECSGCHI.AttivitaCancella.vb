' Cancels an activity by calling AttivitSalva with True, then reports any failure either by
' throwing or by raising a remote event.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient


Imports SytaVan.CLN__STD
Imports SytaVan.CLN_DATA
Imports SytaVan.CLN_STRINGSTd
Imports SytaVan.CLNSTRDATA
Imports SytaVan.CLDP_TYPES
Imports SytaVan.CLE__APP
Imports SytaVan.CLE__LOG
Imports SytaVan.CLDP_PARAM
Imports SytaVan.CLDP_SETTI
Imports SytaVan.CLN_PROGR
Imports SytaVan.CLNS_PERMI

Partial Public Class CLECSGCHI
    Inherits CLE__BASE


    Public Overridable Function AttivitCancella() As Boolean
		Try
			AttivitSalva(True)
			' Reached only when AttivitSalva did not throw.
			AttivitCancella = True
		Catch ex As Exception
			If gestErrorCallThrow() Then
				Throw New NTSException(gestError(ex, Me, "", oApp.InfoError, "", False))
			Else
				' On this path nothing is rethrown, so the function returns the Boolean default,
				' False.
				ThrowRemoteEvent(New NTSEventArgs("", gestError(ex, Me, "", oApp.InfoError, "", False)))
			End If
		End Try
	End Function
End Class
