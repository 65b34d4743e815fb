' Registers a one-argument SQLite aggregate named len_max. It returns the value with the longest
' text form in a group, compared after CStr, and keeps that value as passed in.
Option Strict On
Option Explicit On

Imports System.Data.SQLite

<SQLiteFunction(Name:="len_max", Arguments:=1, FuncType:=FunctionType.Aggregate)> _
Class len_max
    Inherits SQLiteFunction

    Public Overrides Sub [Step](ByVal args() As Object, ByVal stepNumber As Integer, ByRef contextData As Object)

        ' Nulls are skipped; an all-null or empty group leaves contextData Nothing, and the result
        ' is NULL.
        If args.Length = 1 AndAlso Not IsDBNull(args(0)) Then

            ' The strict < keeps the first of equal-length values: "ab", "cd", "x" gives "ab".
            If contextData Is Nothing OrElse CStr(contextData).Length < CStr(args(0)).Length Then
            contextData = args(0)
            End If
        End If
    End Sub

    Public Overrides Function [Final](ByVal contextData As Object) As Object
        Return contextData
    End Function

End Class
