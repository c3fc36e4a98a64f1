' Stand-in for the ERP framework's group-by over DataTables (CLEGROUPBY.NTSGroupBy).
Public Class CLEGROUPBY

    ''' <summary>Fills dttDest with one row per distinct value of strGroupBy among the rows of dttSource
    ''' that match strFilter. strFields lists the columns to return: a column named in the group-by, or
    ''' "sum(column) as name".</summary>
    Public Function NTSGroupBy(ByVal dttSource As DataTable, ByRef dttDest As DataTable, ByVal strFields As String,
                               Optional ByVal strFilter As String = "", Optional ByVal strGroupBy As String = "") As Boolean
        Dim aKeys() As String = strGroupBy.Split(","c).Select(Function(s) s.Trim).Where(Function(s) s <> "").ToArray
        Dim aFields As New List(Of String())   ' {destination, source, "sum" or ""}
        For Each strField As String In strFields.Split(","c)
            Dim m = Text.RegularExpressions.Regex.Match(strField.Trim, "^sum\((\w+)\)\s+as\s+(\w+)$", Text.RegularExpressions.RegexOptions.IgnoreCase)
            If m.Success Then
                aFields.Add({m.Groups(2).Value, m.Groups(1).Value, "sum"})
            Else
                aFields.Add({strField.Trim, strField.Trim, ""})
            End If
        Next
        If dttDest Is Nothing Then dttDest = New DataTable
        dttDest.Clear()
        For Each aField As String() In aFields
            If Not dttDest.Columns.Contains(aField(0)) Then
                dttDest.Columns.Add(aField(0), If(aField(2) = "sum", GetType(Decimal), dttSource.Columns(aField(1)).DataType))
            End If
        Next
        Dim dicGroups As New Dictionary(Of String, DataRow)
        For Each dtrSource As DataRow In dttSource.Select(strFilter)
            Dim strKey As String = String.Join(ChrW(1), aKeys.Select(Function(k) CLN__STD.NTSCStr(dtrSource(k))))
            Dim dtrDest As DataRow = Nothing
            If Not dicGroups.TryGetValue(strKey, dtrDest) Then
                dtrDest = dttDest.NewRow
                For Each aField As String() In aFields
                    dtrDest(aField(0)) = If(aField(2) = "sum", CObj(0D), dtrSource(aField(1)))
                Next
                dttDest.Rows.Add(dtrDest)
                dicGroups.Add(strKey, dtrDest)
            End If
            For Each aField As String() In aFields.Where(Function(f) f(2) = "sum")
                dtrDest(aField(0)) = CLN__STD.NTSCDec(dtrDest(aField(0))) + CLN__STD.NTSCDec(dtrSource(aField(1)))
            Next
        Next
        dttDest.AcceptChanges()
        Return True
    End Function

End Class
