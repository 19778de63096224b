' Converts between date strings and Date values using a caller-supplied pattern; both directions
' apply the same letter translation and fall back to MM/dd/yyyy when the pattern is empty or
' missing.
Option Explicit On

Imports System
Imports System.Globalization
Public Module ModuleParseToDate
    'Parse input date string using the given format pattern
    Public Function parseToDate(ByVal si As String, ByVal sp As String) As Date
        Dim strPattern As String = sp
        If IsNothing(sp) Or IsDBNull(sp) Or sp = String.Empty Then
            strPattern = "MM/dd/yyyy"
        Else
            ' Maps pattern letters to .NET ones: "hh:mm a" becomes "hh:mm tt" (AM/PM), and "E"
            ' becomes "dddd" (full weekday name).
            strPattern = strPattern.Replace("a", "tt")
            strPattern = strPattern.Replace("E", "dddd")
        End If

        Dim DfI As New DateTimeFormatInfo()

        ' Every pattern slot gets the same string, so Parse, which does not require an exact
        ' match, reads the input under this pattern.
        DfI.FullDateTimePattern = strPattern
        DfI.LongDatePattern = strPattern
        DfI.ShortDatePattern = strPattern
        DfI.LongTimePattern = strPattern
        DfI.ShortTimePattern = strPattern

        Return DateTime.Parse(si, DfI)
    End Function

    'Format a date to a string using the format pattern 'sp'
    Public Function parseFromDate(ByVal d As DateTime, ByVal sp As String) As String
        Dim strPattern As String = sp
        If (IsNothing(sp) Or IsDBNull(sp) Or sp = String.Empty) Then
            strPattern = "MM/dd/yyyy"
        Else
            strPattern = strPattern.Replace("a", "tt")
            strPattern = strPattern.Replace("E", "dddd")
        End If

        ' Invariant info keeps month names and separators independent of the current culture.
        Return d.ToString(strPattern, DateTimeFormatInfo.InvariantInfo)
    End Function
End Module
