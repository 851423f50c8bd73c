' Loads an SVG file, rewrites its styling as plain presentation attributes, and saves the result
' beside the application. SanitizeSvg runs a fixed sequence: it clears element prefixes, moves
' inline style declarations onto attributes, applies id and class rules parsed from style
' elements, repairs run-together numbers in path, polygon and polyline geometry, then deletes the
' style elements. ParseStyleBlock and ApplyStyles are shared by the inline and stylesheet steps.
' ApplyStyles keeps only the fill, stroke and opacity properties plus transform. The style
' elements must be deleted last, because ParseCssRules reads their text.
Imports System.IO
Imports System.IO.MemoryMappedFiles
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Net.Mail

Imports System.Data.Sql
Imports System.Data.SqlClient

Imports Microsoft.Win32

Imports System.Text.RegularExpressions
Imports System.Drawing.Imaging
Namespace VStudioClass
Public Class SanitizeSVGClass
    Public Shared Function SanitizeSvg(rawSvgPath As String) As String
        ' With XmlResolver set to Nothing, the document does not fetch external DTDs or entities
        ' while loading.
        Dim doc As New XmlDocument() With {
            .XmlResolver = Nothing
        }
        doc.Load(rawSvgPath)

        ' Clearing prefixes first lets prefixed style elements match the plain "style" tag name
        ' used by later steps.
        RemoveNamespaces(doc)
        ' Inline style runs before id and class rules, and ApplyStyles never overwrites an existing
        ' attribute, so the first source to set a property keeps it.
        ConvertInlineStyleAttributes(doc)
        ConvertCssToAttributes(doc)
        FixNumbers(doc)
        ' RemoveStyleNodes must stay after ConvertCssToAttributes, because ParseCssRules reads the
        ' style elements' text.
        RemoveStyleNodes(doc)

        ' Each call writes to the same FixedSVG.svg and overwrites it; the input file is left
        ' unchanged.
        Dim pathOutput As String = My.Application.Info.DirectoryPath & "\FixedSVG.svg"
        doc.Save(pathOutput)

        Return pathOutput  ' Ritorna il percorso del file salvato
    End Function

    Private Shared Sub RemoveNamespaces(doc As XmlDocument)
        For Each n As XmlNode In doc.SelectNodes("//*")
            ' Only the prefix is cleared; each element's namespace URI is not touched here.
            n.Prefix = Nothing
        Next
    End Sub

    Private Shared Sub ConvertCssToAttributes(doc As XmlDocument)
        Dim sheet = ParseCssRules(doc)

        ' Id rules are applied before class rules, and ApplyStyles never overwrites an attribute,
        ' so an id rule wins. For example, rect id="a" class="b" with #a{fill:red} and
        ' .b{fill:blue} ends with fill="red".
        For Each el As XmlElement In doc.SelectNodes("//*")
            ' ---- by id ----
            If el.HasAttribute("id") Then
                Dim key = "#" & el.GetAttribute("id")
                If sheet.ContainsKey(key) Then ApplyStyles(el, sheet(key))
            End If

            ' ---- by class (supports multiple classes) ----
            If el.HasAttribute("class") Then
                ' Classes are split on spaces and commas and applied left to right, so with
                ' class="x y" a property set by .x beats the same property in .y.
                For Each c As String In el.GetAttribute("class").Split({" "c, ","c}, StringSplitOptions.RemoveEmptyEntries)
                    Dim key = "." & c
                    If sheet.ContainsKey(key) Then ApplyStyles(el, sheet(key))
                Next
            End If
        Next
    End Sub

    Private Shared Function ParseCssRules(doc As XmlDocument) _
        As Dictionary(Of String, Dictionary(Of String, String))

        ' Selector keys ignore case, so ".Btn" and ".btn" share one entry.
        Dim result As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)

        ' Simple regex – selector { declarations }
        Dim ruleRx = New Regex("([\.#][A-Za-z0-9_-]+(?:\s*,\s*[\.#][A-Za-z0-9_-]+)*)\s*\{([^}]*)\}")

        ' The rule regex matches only id and class selectors, optionally comma-separated, and
        ' bodies cannot contain "}". For example, ".a, #b { fill:red }" yields the keys ".a" and
        ' "#b".
        For Each styleNode As XmlNode In doc.GetElementsByTagName("style")
            For Each m As Match In ruleRx.Matches(styleNode.InnerText)
                Dim selectors() = m.Groups(1).Value.Split(","c)
                For Each s In selectors
                    s = s.Trim()
                    If Not result.ContainsKey(s) Then
                        result(s) = ParseStyleBlock(m.Groups(2).Value)
                    Else
                        ' A selector that was seen before is merged: later declarations replace
                        ' earlier ones for the same property.
                        Dim extra = ParseStyleBlock(m.Groups(2).Value)
                        For Each kv In extra
                            result(s)(kv.Key) = kv.Value
                        Next
                    End If
                Next
            Next
        Next
        Return result
    End Function

    Private Shared Sub ConvertInlineStyleAttributes(doc As XmlDocument)
        For Each el As XmlElement In doc.SelectNodes("//*[@style]")
            Dim css = el.GetAttribute("style")
            ApplyStyles(el, ParseStyleBlock(css))
            ' The style attribute is removed after parsing, so any property outside the list in
            ' ApplyStyles is dropped.
            el.RemoveAttribute("style")
        Next
    End Sub

    Private Shared Function ParseStyleBlock(block As String) As Dictionary(Of String, String)
        Dim map As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        For Each decl In block.Split({";"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim idx As Integer = decl.IndexOf(":"c)
            ' The test idx > 0 skips parts with no colon or an empty name. The value is everything
            ' after the first colon, so "a:b:c" maps a to "b:c", and a repeated property keeps its
            ' last value.
            If idx > 0 Then
                Dim prop = decl.Substring(0, idx).Trim()
                Dim value = decl.Substring(idx + 1).Trim()
                map(prop) = value
            End If
        Next
        Return map
    End Function

    Private Shared Sub ApplyStyles(el As XmlElement, styles As Dictionary(Of String, String))
        For Each kv In styles
            Dim prop = kv.Key.ToLowerInvariant()
            Dim value = kv.Value

            ' skip declarations whose VALUE is empty
            If String.IsNullOrEmpty(value.Trim()) Then Continue For

            Select Case prop
                ' visual attributes
                Case "fill", "stroke", "stroke-width", "stroke-linecap",
                 "stroke-linejoin", "stroke-miterlimit", "opacity",
                 "fill-opacity", "stroke-opacity"

                    ' An attribute already present on the element, or set by an earlier source, is
                    ' kept as it is.
                    If Not el.HasAttribute(prop) Then el.SetAttribute(prop, value)

                Case "transform"
                    Dim clean = CleanTransform(value)
                    Dim current = el.GetAttribute("transform")

                    ' When the element already has a transform, the cleaned one is skipped if it
                    ' already appears in that text. For example, an existing "rotate(30)" plus an
                    ' incoming "rotate(30deg)", which cleans to "rotate(30)", is not added.
                    If String.IsNullOrEmpty(current.Trim()) Then
                        ' nessun transform su SVG → nuovo
                        el.SetAttribute("transform", clean)

                    ElseIf Not current.Contains(clean) Then
                        ' concatena in coda; basta non duplicare la stessa porzione
                        el.SetAttribute("transform", current & " " & clean)
                    End If
            End Select
        Next
    End Sub

    ' rimuove “deg”, “px”, virgole ecc.
    Private Shared Function CleanTransform(t As String) As String
        ' rotate(30deg)  →  rotate(30)
        t = Regex.Replace(t, "(?i)deg", "")
        ' translate(10px, 8px) → translate(10  8)
        t = Regex.Replace(t, "(?i)px", "")
        ' usa spazi invece di virgole per uniformità
        t = t.Replace(",", " ")
        Return t.Trim()
    End Function

    Private Shared Sub FixNumbers(doc As XmlDocument)

        ' 1. decimal followed by a new decimal:  "9.002.6514"
        Dim rxDecDec = New Regex("(-?\d+\.\d+)\.(?=\d)")
        ' 2. leading-dot chain:  ".312.8209.2047"
        Dim rxLeadDot = New Regex("(-?\.\d+)\.(?=\d)")
        ' 3. missing space before a minus:  "24.5127-0.7385" → 24.5127 -0.7385
        Dim rxSpaceMinus = New Regex("(\d)(?=-\d)")

        ' local-name() matches these elements whatever their namespace.
        For Each el As XmlElement In doc.SelectNodes(
                   "//*[local-name()='path' or local-name()='polygon' or local-name()='polyline']")
            ' "d" is used when present; "points" is used only when "d" is absent.
            Dim attr = If(el.GetAttributeNode("d"), el.GetAttributeNode("points"))
            If attr IsNot Nothing Then
                Dim v = attr.Value
                ' iterate until stable, because replacements overlap
                While rxDecDec.IsMatch(v)
                    v = rxDecDec.Replace(v, "$1 .")
                End While
                While rxLeadDot.IsMatch(v)
                    v = rxLeadDot.Replace(v, "$1 .")
                End While
                v = rxSpaceMinus.Replace(v, "$1 ")
                ' The value is written back even when no pattern changed it.
                attr.Value = v
            End If
        Next

    End Sub

    Private Shared Sub RemoveStyleNodes(doc As XmlDocument)
        Dim toDelete As New List(Of XmlNode)
        ' The nodes are collected first because removing them while walking the live list from
        ' GetElementsByTagName would shift it.
        For Each n As XmlNode In doc.GetElementsByTagName("style")
            toDelete.Add(n)
        Next
        For Each n In toDelete
            n.ParentNode.RemoveChild(n)
        Next
    End Sub

End Class
End Namespace
