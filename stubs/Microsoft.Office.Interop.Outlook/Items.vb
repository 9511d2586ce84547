' Stand-in for Outlook's interop assembly (Microsoft.Office.Interop.Outlook) that keeps its data in one XML file.
' This file: Items, a view over the items of a folder (or over the result of Restrict).
Imports System.Reflection
Imports System.Text.RegularExpressions

Namespace Microsoft.Office.Interop.Outlook

    Public Class Items
        Implements IEnumerable
        Private ReadOnly mFolder As MAPIFolder
        Private ReadOnly mFixed As List(Of Object)    ' the items of a Restrict result; Nothing = the folder's items
        Private mSortKey As String = ""
        Private mDescending As Boolean
        Private mRecurrences As Boolean
        Private mCache As List(Of Object)
        Private mStamp As Integer

        Friend Sub New(folder As MAPIFolder, fixedList As List(Of Object))
            mFolder = folder : mFixed = fixedList
        End Sub

        ''' <summary>With Sort("[Start]"), recurring appointments are listed as their occurrences.</summary>
        Public Property IncludeRecurrences As Boolean
            Get
                Return mRecurrences
            End Get
            Set(value As Boolean)
                mRecurrences = value : mCache = Nothing
            End Set
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return View().Count
            End Get
        End Property

        ''' <summary>1-based.</summary>
        Default Public ReadOnly Property Item(Index As Object) As Object
            Get
                Return View()(CInt(Index) - 1)
            End Get
        End Property

        ''' <summary>A new unsaved item of this folder; it joins the folder on Save().</summary>
        Public Function Add(Optional Type As Object = Nothing) As Object
            Return ItemCore.Make(If(Type Is Nothing, mFolder.DefaultItemType, CType(Type, OlItemType)), mFolder)
        End Function

        ''' <summary>Understands clauses "[Prop] op 'value'" joined by And, optionally in parentheses.</summary>
        Public Function Restrict(Filter As String) As Items
            Return New Items(mFolder, View().Where(Function(it) Matches(it, Filter)).ToList())
        End Function

        ''' <summary>Sorts by one property, e.g. "[Start]"; items without it keep their order at the front.</summary>
        Public Sub Sort([Property] As String, Optional Descending As Object = False)
            mSortKey = [Property].Trim("["c, "]"c, " "c) : mDescending = CBool(Descending) : mCache = Nothing
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return View().GetEnumerator()
        End Function

        ' The list seen through this view. It is kept until the store file is written again.
        Private Function View() As List(Of Object)
            If mCache IsNot Nothing AndAlso mStamp = mFolder.Store.Stamp Then Return mCache
            Dim expand = mRecurrences AndAlso mSortKey.Equals("Start", StringComparison.OrdinalIgnoreCase)
            Dim list As New List(Of Object)
            For Each it In If(mFixed, mFolder.L)
                Dim a = TryCast(it, AppointmentItem)
                If expand AndAlso a IsNot Nothing AndAlso a.IsRecurring AndAlso Not a.IsOccurrence Then list.AddRange(a.Occurrences()) Else list.Add(it)
            Next
            If mSortKey <> "" Then
                Dim key = Function(o As Object) ValueOf(o, mSortKey)
                list = If(mDescending, list.OrderByDescending(key, Comparer(Of Object).Default), list.OrderBy(key, Comparer(Of Object).Default)).ToList()
            End If
            mCache = list : mStamp = mFolder.Store.Stamp
            Return list
        End Function

        Private Shared Function ValueOf(o As Object, name As String) As Object
            Dim p = o.GetType().GetProperty(name, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
            Return If(p Is Nothing, Nothing, p.GetValue(o, Nothing))
        End Function

        ' Dates in the filter are read in the current culture (then the invariant one, i.e. M/D/YYYY); a value that
        ' parses is compared as a date with a Date property, anything else as text. An item without the property
        ' never matches.
        Private Shared Function Matches(it As Object, filter As String) As Boolean
            Dim f = filter.Trim()
            Do While f.StartsWith("(") AndAlso f.EndsWith(")")
                f = f.Substring(1, f.Length - 2).Trim()
            Loop
            For Each clause In Regex.Split(f, "\s+And\s+", RegexOptions.IgnoreCase)
                Dim m = Regex.Match(clause, "^\s*\(?\s*\[(\w+)\]\s*(>=|<=|<>|=|>|<)\s*'([^']*)'\s*\)?\s*$")
                If Not m.Success Then Throw New ArgumentException("Filter not understood: " & filter)
                Dim p = it.GetType().GetProperty(m.Groups(1).Value, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
                If p Is Nothing Then Return False
                Dim v = p.GetValue(it, Nothing), text = m.Groups(3).Value, d As Date, c As Integer
                If TypeOf v Is Date AndAlso (Date.TryParse(text, d) OrElse Date.TryParse(text, CultureInfo.InvariantCulture, DateTimeStyles.None, d)) Then
                    c = CDate(v).CompareTo(d)
                Else
                    c = String.Compare(Convert.ToString(v), text, StringComparison.OrdinalIgnoreCase)
                End If
                Dim ok As Boolean
                Select Case m.Groups(2).Value
                    Case ">" : ok = c > 0
                    Case ">=" : ok = c >= 0
                    Case "<" : ok = c < 0
                    Case "<=" : ok = c <= 0
                    Case "=" : ok = c = 0
                    Case Else : ok = c <> 0
                End Select
                If Not ok Then Return False
            Next
            Return True
        End Function
    End Class

End Namespace
