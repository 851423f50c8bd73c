' Finds the x:Name under which a given object is registered in a WPF name scope. Candidate names,
' which can be pulled from XAML text by a regex, are looked up in the root's name scope and in
' nested DrawingGroup children to build a name-to-object map. The target is then matched against
' that map by reference.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Text.RegularExpressions

Public Class XAMLUtility
    Public Shared Function GetXamlNameFromNameScope(root As Object, target As Object,_possibleNames As List(Of String)) As String
        ' NameScopeから該当インスタンスのx:Name名を取得
        Dim scope As System.Windows.Markup.INameScope = System.Windows.NameScope.GetNameScope(CType(root, DependencyObject))
        ' The root needs its own name scope; without one, no lookup is tried and Nothing is
        ' returned.
        If scope Is Nothing Then Return Nothing

        ' x:Name一覧を列挙（手動でName列挙可）
        Dim dic As New Dictionary(Of String, Object)
        CollectNames(root, dic,_possibleNames)

        For Each pair As KeyValuePair(Of String, Object) In dic
            ' Reference identity decides the match, and the first matching key found is returned.
            If pair.Value Is target Then
                Return pair.Key
            End If
        Next
        Return Nothing
    End Function
    ' XAML文字列からx:Nameを正規表現で抽出
    Public Shared Function ExtractNamesFromXaml(xaml As String) As List(Of String)
        Dim names As New List(Of String)
        ' Only double-quoted values match, so x:Name = "btnOk" yields btnOk while a single-quoted
        ' name is skipped.
        Dim regex As New Regex("x:Name\s*=\s*""([^""]+)""")
        For Each m As System.Text.RegularExpressions.Match In regex.Matches(xaml)
            names.Add(m.Groups(1).Value)
        Next
        Return names
    End Function

    Private Shared Sub CollectNames(obj As Object, dict As Dictionary(Of String, Object),_possibleNames As List(Of String))
        ' NameScope 取得
        Dim scope = System.Windows.NameScope.GetNameScope(CType(obj, DependencyObject))
        If scope IsNot Nothing Then
            For Each possibleName In _possibleNames
                Dim found = scope.FindName(possibleName)
                ' The first scope to resolve a name keeps it, so a nested scope cannot overwrite
                ' an entry made from the root.
                If found IsNot Nothing AndAlso Not dict.ContainsKey(possibleName) Then
                    dict.Add(possibleName, found)
                End If
            Next
        End If

        ' DrawingGroup.Children
        If TypeOf obj Is System.Windows.Media.DrawingGroup Then
            Dim dg As System.Windows.Media.DrawingGroup = CType(obj, System.Windows.Media.DrawingGroup)
            For Each child In dg.Children
                CollectNames(child, dict,_possibleNames)
            Next
        End If
    End Sub

End Class
