' Fills an entity from a clsMemoryFile by reading code/value line pairs: code 8 sets Layer, code 2
' sets ID, codes 10 and 20 set X and Y, and other codes are skipped.
Option Compare Text
Option Strict Off
Option Explicit On


Public Class clsEntity
    Inherits clsObjBase

    Friend Function Load(ByRef mf As clsMemoryFile) As Boolean

        Dim command As String
        Dim value As String

        command = "0"
        value = "0"

        Try
            Do
                mf.GetLineCouple(command, value)
                If command = "8" Then
                    Layer = value
                ElseIf command = "2" Then
                    ID = value
                ElseIf command = "10" Then
                    X = value.Replace(".", g_NumberDecimalSeparator)
                ElseIf command = "20" Then
                    Y = value.Replace(".", g_NumberDecimalSeparator)
                End If
            Loop Until command.Equals("0")

            ' The loop ends after reading the next "0" pair, which opens the following entity, so
            ' stepping back two lines leaves that pair for the caller.
            mf.Position -= 2

            Load = True
        Catch ex As Exception
            Load = False
        End Try
    End Function

End Class
