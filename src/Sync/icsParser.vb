Imports System.Text.RegularExpressions

Namespace Sync
    ''' <summary>
    ''' Reads iCalendar text into its VEVENT and VTODO components. A component is a list of its property
    ''' lines, each {NAME, parameters (";NAME=value..."), value}, starting with its BEGIN line; of a nested
    ''' VALARM only the TRIGGER is kept. Lines are unfolded first.
    ''' </summary>
    Public Class icsParser
        Public Enum PARSER_COMPONENT
            DDAY
        End Enum

        Public events As Array

        Public Sub New(ByVal icsText As String)
            Dim list As New ArrayList
            Dim component As List(Of String()) = Nothing
            Dim inAlarm As Boolean = False
            For Each line As String In Regex.Replace(icsText, "\r?\n[ \t]", "").Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                Dim m As Match = Regex.Match(line, "^([\w-]+)((?:;[\w-]+=(?:""[^""]*""|[^:;""])*)*):(.*)$")
                If Not m.Success Then Continue For
                Dim name As String = m.Groups(1).Value.ToUpper
                Dim value As String = m.Groups(3).Value
                If name = "BEGIN" AndAlso (value.ToUpper = "VEVENT" Or value.ToUpper = "VTODO") Then
                    component = New List(Of String())
                    list.Add(component)
                ElseIf name = "END" AndAlso (value.ToUpper = "VEVENT" Or value.ToUpper = "VTODO") Then
                    component = Nothing
                    Continue For
                ElseIf name = "BEGIN" Or name = "END" Then
                    inAlarm = (name = "BEGIN" And value.ToUpper = "VALARM")
                    Continue For
                End If
                If component IsNot Nothing AndAlso (Not inAlarm Or name = "TRIGGER") Then component.Add({name, m.Groups(2).Value, value})
            Next
            events = list.ToArray
        End Sub

        ''' <summary>The property lines of that name.</summary>
        Public Shared Function lines(ByVal component As List(Of String()), ByVal name As String) As List(Of String())
            Return component.FindAll(Function(l) l(0) = name)
        End Function

        ''' <summary>The value of the first line of that name; "" when there is none.</summary>
        Public Shared Function value(ByVal component As List(Of String()), ByVal name As String) As String
            Dim line As String() = component.Find(Function(l) l(0) = name)
            Return If(line Is Nothing, "", line(2))
        End Function

        ''' <summary>A parameter of a property line, without quotes; "" when it is not there.</summary>
        Public Shared Function param(ByVal line As String(), ByVal name As String) As String
            Return Regex.Match(line(1), ";" & name & "=""?([^"";]*)", RegexOptions.IgnoreCase).Groups(1).Value
        End Function
    End Class
End Namespace
