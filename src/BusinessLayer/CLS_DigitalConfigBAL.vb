' Gives callers the digitizer configuration entity by passing the request straight to
' CLS_DigitalConfigDAL, and publishes the book name "Digital_Config" as a constant.
Option Explicit On
Option Strict On

Imports LORVAVEX.MINETRA.Satelites.ValidaNET.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.ValidaNET.DataLayer

Namespace BusinessLayer
    Public Class CLS_DigitalConfigBAL

        ' ---------------------------------------------------------------------
        ' --- Required Constants
        ' ---------------------------------------------------------------------
        Public Const BookName As String = "Digital_Config"


        ' ---------------------------------------------------------------------
        ' --- Required Methods
        ' ---------------------------------------------------------------------
        Public Function GetEntityObject() As CLS_DigitalConfigInfo
            ' Nothing is cached or checked here; whatever the data layer returns, including
            ' Nothing, goes back to the caller unchanged.
            Return CLS_DigitalConfigDAL.GetEntityObject()
        End Function

    End Class
End Namespace
