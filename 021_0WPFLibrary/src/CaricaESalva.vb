Imports System.Data
Imports Microsoft.VisualBasic
Imports System.Windows
Imports System.Windows.Markup

Partial Public Module CaricaESalva
    ''' <summary>
    ''' Builds the template object for one drawing element from a loaded DataSet. It reads
    ''' Pel.TemplateCode, creates the matching template class, stores it in Pel.ObjTemplate and
    ''' fills it from row 0 of that element's own table. Pel is typed Object, so TemplateCode and
    ''' ObjTemplate are resolved through late binding at run time, and a missing member fails only
    ''' when its line runs. None of the four ByRef parameters is reassigned here. Only members of
    ''' Pel and of the new template change.
    ''' </summary>
    Public Sub CaricaCase(ByRef Pel As Object, ByRef ds As DataSet, ByRef listaPAthGeo As List(Of System.Windows.Media.PathGeometry), ByRef dt As DataTable)
        ' Codes are matched as exact strings, and there is no Case Else. A code that matches no
        ' branch creates nothing, leaves Pel.ObjTemplate as it was and raises no error, so a new
        ' template type needs its own Case here. "C000", "P014" and "P015" share one branch.
        ' "X017" to "X021" each create an X016 object. The order of the Cases has no effect
        ' because every code appears only once.
        Select Case Pel.TemplateCode

            ' S001 to S011, S998 and S999 all read the same fields: width, height, position,
            ' LargeVG and Distances. Each then attaches the caller's path list. The only
            ' difference between these branches is the class they instantiate, so a change to how
            ' S templates load has to be repeated in all thirteen.
            Case "S001"
                Dim dtt As DataTable

                ' Each element's values live in a table of their own, named from the PelID in row
                ' 0 of dt. A PelID of 7 gives the name "Template-7-". DataTableCollection returns
                ' Nothing for an unknown name, so a missing table shows up as a
                ' NullReferenceException at the first dtt.Rows access. An empty table fails there
                ' with an IndexOutOfRangeException instead. Only row 0 of either table is ever
                ' read, and extra rows are ignored.
                dtt = ds.Tables.Item("Template-" & dt.Rows(0)("PelID") & "-")
                Dim OT As New S001
                Pel.ObjTemplate = OT


                ' Numbers are stored as text and may use a comma as the decimal separator. Val
                ' always expects a dot, whatever the current culture, so the comma is replaced
                ' first: "12,5" becomes "12.5" and yields 12.5. Val stops at the first character
                ' it cannot use instead of throwing. So "1.234,5" becomes "1.234.5" and quietly
                ' yields 1.234, and text such as "abc" yields 0.
                OT.Width = Val(dtt.Rows(0)("width").ToString.Replace(",", "."))
                ' Height follows the same comma-to-dot rule as width. Neither read is wrapped in a
                ' Try. A table without a width or height column makes the DataRow indexer throw
                ' ArgumentException, which leaves CaricaCase with the rest of this template unset.
                OT.Height = Val(dtt.Rows(0)("height").ToString.Replace(",", "."))
                ' Position is stored as XAML text and rebuilt by ParseXaml. Whatever object the
                ' root element describes becomes Position. CType to String throws if the cell
                ' holds DBNull, and ParseXaml throws on a disallowed element or bad markup.
                ' Neither error is caught here, so either one ends this call.
                OT.Position = ParseXaml(CType(dtt.Rows(0)("position"), String))
                ' In the S branches LargeVG is read without a Try, so a file lacking this column
                ' stops the load at this point. V000 reads the same column inside a Try and keeps
                ' going.
                OT.LargeVG = CBool(dtt.Rows(0)("LargeVG"))
                Try
                    ' Distances is one text cell of semicolon-separated numbers. Each piece goes
                    ' through the same comma-to-dot Val conversion. For "10,5;20;30,25" the list
                    ' becomes 10.5, 20 and 30.25. A trailing semicolon adds one extra entry,
                    ' because Split keeps the empty piece after the last separator.
                    OT.Distances = Split(CStr(dtt.Rows(0)("Distances")), ";").ToList.ConvertAll(Of Double)(Function(i) Val(i.ToString.Replace(",", ".")))
                Catch ex As Exception
                    ' Any failure while reading Distances leaves it as a new empty list instead of
                    ' ending the load. Examples are a missing column (ArgumentException) or a
                    ' DBNull that CStr cannot convert (InvalidCastException). Code that later
                    ' reads Distances must therefore cope with zero entries.
                    OT.Distances = New List(Of Double)
                End Try
                ' The list passed in by the caller is what gets stored; no geometry is read from
                ' this element's table. Every branch ends with this same assignment, so PathGeo
                ' always comes from listaPAthGeo whatever the template type.
                OT.PathGeo = listaPAthGeo
            ' S002 loads the same fields, in the same order, as S001.
            Case "S002"
                Dim dtt As DataTable

                ' Every branch repeats this table lookup with the same name pattern. Changing how
                ' element tables are named means editing it in every Case, not in one place.
                dtt = ds.Tables.Item("Template-" & dt.Rows(0)("PelID") & "-")
                Dim OT As New S002
                Pel.ObjTemplate = OT


                ' Besides the decimal comma, Val skips blanks inside the text. So "1 000" reads as
                ' 1000, while "1.000" reads as 1, because the dot is taken as the decimal point.
                OT.Width = Val(dtt.Rows(0)("width").ToString.Replace(",", "."))
                OT.Height = Val(dtt.Rows(0)("height").ToString.Replace(",", "."))
                OT.Position = ParseXaml(CType(dtt.Rows(0)("position"), String))
                OT.LargeVG = CBool(dtt.Rows(0)("LargeVG"))
                Try
                    OT.Distances = Split(CStr(dtt.Rows(0)("Distances")), ";").ToList.ConvertAll(Of Double)(Function(i) Val(i.ToString.Replace(",", ".")))
                Catch ex As Exception
                    OT.Distances = New List(Of Double)
                End Try
                OT.PathGeo = listaPAthGeo

            ' S003 uses the same field set as S001 and S002, including the unguarded LargeVG read.
            Case "S003"
                Dim dtt As DataTable

                dtt = ds.Tables.Item("Template-" & dt.Rows(0)("PelID") & "-")
                Dim OT As New S003
                Pel.ObjTemplate = OT


                OT.Width = Val(dtt.Rows(0)("width").ToString.Replace(",", "."))
                OT.Height = Val(dtt.Rows(0)("height").ToString.Replace(",", "."))
                OT.Position = ParseXaml(CType(dtt.Rows(0)("position"), String))
                OT.LargeVG = CBool(dtt.Rows(0)("LargeVG"))
                Try
                    OT.Distances = Split(CStr(dtt.Rows(0)("Distances")), ";").ToList.ConvertAll(Of Double)(Function(i) Val(i.ToString.Replace(",", ".")))
                Catch ex As Exception
                    OT.Distances = New List(Of Double)
                End Try
                OT.PathGeo = listaPAthGeo

            ' S004 has the same layout as the S branches above.
            Case "S004"
                Dim dtt As DataTable

                dtt = ds.Tables.Item("Template-" & dt.Rows(0)("PelID") & "-")
                Dim OT As New S004
                Pel.ObjTemplate = OT


                OT.Width = Val(dtt.Rows(0)("width").ToString.Replace(",", "."))
                OT.Height = Val(dtt.Rows(0)("height").ToString.Replace(",", "."))
                OT.Position = ParseXaml(CType(dtt.Rows(0)("position"), String))
                OT.LargeVG = CBool(dtt.Rows(0)("LargeVG"))
                Try
                    OT.Distances = Split(CStr(dtt.Rows(0)("Distances")), ";").ToList.ConvertAll(Of Double)(Function(i) Val(i.ToString.Replace(",", ".")))
                Catch ex As Exception
                    OT.Distances = New List(Of Double)
                End Try
                OT.PathGeo = listaPAthGeo

            Case "S005"
                Dim dtt As DataTable

                dtt = ds.Tables.Item("Template-" & dt.Rows(0)("PelID") & "-")
                Dim OT As New S005
                Pel.ObjTemplate = OT


                OT.Width = Val(dtt.Rows(0)("width").ToString.Replace(",", "."))
                OT.Height = Val(dtt.Rows(0)("height").ToString.Replace(",", "."))
                OT.Position = ParseXaml(CType(dtt.Rows(0)("position"), String))
                OT.LargeVG = CBool(dtt.Rows(0)("LargeVG"))
                Try
                    OT.Distances = Split(CStr(dtt.Rows(0)("Distances")), ";").ToList.ConvertAll(Of Double)(Function(i) Val(i.ToString.Replace(",", ".")))
                Catch ex As Exception
                    OT.Distances = New List(Of Double)
                End Try
                OT.PathGeo = listaPAthGeo

            ' S006, like every S branch, reads no numbered P columns. Its size comes only from
            ' width, height and position.
            Case "S006"
                Dim dtt As DataTable

                dtt = ds.Tables.Item("Template-" & dt.Rows(0)("PelID") & "-")
                Dim OT As New S006
                Pel.ObjTemplate = OT


                OT.Width = Val(dtt.Rows(0)("width").ToString.Replace(",", "."))
                OT.Height = Val(dtt.Rows(0)("height").ToString.Replace(",", "."))
                OT.Position = ParseXaml(CType(dtt.Rows(0)("position"), String))
                OT.LargeVG = CBool(dtt.Rows(0)("LargeVG"))
                Try
                    OT.Distances = Split(CStr(dtt.Rows(0)("Distances")), ";").ToList.ConvertAll(Of Double)(Function(i) Val(i.ToString.Replace(",", ".")))
                Catch ex As Exception
                    OT.Distances = New List(Of Double)
                End Try
                OT.PathGeo = listaPAthGeo

            Case "S007"
                Dim dtt As DataTable

                dtt = ds.Tables.Item("Template-" & dt.Rows(0)("PelID") & "-")
                Dim OT As New S007
                Pel.ObjTemplate = OT


                OT.Width = Val(dtt.Rows(0)("width").ToString.Replace(",", "."))
                OT.Height = Val(dtt.Rows(0)("height").ToString.Replace(",", "."))
                OT.Position = ParseXaml(CType(dtt.Rows(0)("position"), String))
                OT.LargeVG = CBool(dtt.Rows(0)("LargeVG"))
                Try
                    OT.Distances = Split(CStr(dtt.Rows(0)("Distances")), ";").ToList.ConvertAll(Of Double)(Function(i) Val(i.ToString.Replace(",", ".")))
                Catch ex As Exception
                    OT.Distances = New List(Of Double)
                End Try
                OT.PathGeo = listaPAthGeo

            Case "S008"
                Dim dtt As DataTable

                dtt = ds.Tables.Item("Template-" & dt.Rows(0)("PelID") & "-")
                Dim OT As New S008
                Pel.ObjTemplate = OT


                OT.Width = Val(dtt.Rows(0)("width").ToString.Replace(",", "."))
                OT.Height = Val(dtt.Rows(0)("height").ToString.Replace(",", "."))
                OT.Position = ParseXaml(CType(dtt.Rows(0)("position"), String))
                OT.LargeVG = CBool(dtt.Rows(0)("LargeVG"))
                Try
                    OT.Distances = Split(CStr(dtt.Rows(0)("Distances")), ";").ToList.ConvertAll(Of Double)(Function(i) Val(i.ToString.Replace(",", ".")))
                Catch ex As Exception
                    OT.Distances = New List(Of Double)
                End Try
                OT.PathGeo = listaPAthGeo

            ' S009 has the same layout as the other S branches.
            Case "S009"
                Dim dtt As DataTable

                dtt = ds.Tables.Item("Template-" & dt.Rows(0)("PelID") & "-")
                Dim OT As New S009
                Pel.ObjTemplate = OT


                OT.Width = Val(dtt.Rows(0)("width").ToString.Replace(",", "."))
                OT.Height = Val(dtt.Rows(0)("height").ToString.Replace(",", "."))
                OT.Position = ParseXaml(CType(dtt.Rows(0)("position"), String))
                OT.LargeVG = CBool(dtt.Rows(0)("LargeVG"))
                Try
                    OT.Distances = Split(CStr(dtt.Rows(0)("Distances")), ";").ToList.ConvertAll(Of Double)(Function(i) Val(i.ToString.Replace(",", ".")))
                Catch ex As Exception
                    OT.Distances = New List(Of Double)
                End Try
                OT.PathGeo = listaPAthGeo

            Case "S010"
                Dim dtt As DataTable

                dtt = ds.Tables.Item("Template-" & dt.Rows(0)("PelID") & "-")
                Dim OT As New S010
                Pel.ObjTemplate = OT


                OT.Width = Val(dtt.Rows(0)("width").ToString.Replace(",", "."))
                OT.Height = Val(dtt.Rows(0)("height").ToString.Replace(",", "."))
                OT.Position = ParseXaml(CType(dtt.Rows(0)("position"), String))
                OT.LargeVG = CBool(dtt.Rows(0)("LargeVG"))
                Try
                    OT.Distances = Split(CStr(dtt.Rows(0)("Distances")), ";").ToList.ConvertAll(Of Double)(Function(i) Val(i.ToString.Replace(",", ".")))
                Catch ex As Exception
                    OT.Distances = New List(Of Double)
                End Try
                OT.PathGeo = listaPAthGeo

            Case "S011"
                Dim dtt As DataTable

                dtt = ds.Tables.Item("Template-" & dt.Rows(0)("PelID") & "-")
                Dim OT As New S011
                Pel.ObjTemplate = OT


                OT.Width = Val(dtt.Rows(0)("width").ToString.Replace(",", "."))
                OT.Height = Val(dtt.Rows(0)("height").ToString.Replace(",", "."))
                OT.Position = ParseXaml(CType(dtt.Rows(0)("position"), String))
                OT.LargeVG = CBool(dtt.Rows(0)("LargeVG"))
                Try
                    OT.Distances = Split(CStr(dtt.Rows(0)("Distances")), ";").ToList.ConvertAll(Of Double)(Function(i) Val(i.ToString.Replace(",", ".")))
                Catch ex As Exception
                    OT.Distances = New List(Of Double)
                End Try
                OT.PathGeo = listaPAthGeo

            ' S999 and S998 come after S011 in the code, but they load exactly like the other S
            ' codes.
            Case "S999"
                Dim dtt As DataTable

                dtt = ds.Tables.Item("Template-" & dt.Rows(0)("PelID") & "-")
                Dim OT As New S999
                Pel.ObjTemplate = OT


                OT.Width = Val(dtt.Rows(0)("width").ToString.Replace(",", "."))
                OT.Height = Val(dtt.Rows(0)("height").ToString.Replace(",", "."))
                OT.Position = ParseXaml(CType(dtt.Rows(0)("position"), String))
                OT.LargeVG = CBool(dtt.Rows(0)("LargeVG"))
                Try
                    OT.Distances = Split(CStr(dtt.Rows(0)("Distances")), ";").ToList.ConvertAll(Of Double)(Function(i) Val(i.ToString.Replace(",", ".")))
                Catch ex As Exception
                    OT.Distances = New List(Of Double)
                End Try
                OT.PathGeo = listaPAthGeo

            Case "S998"
                Dim dtt As DataTable

                dtt = ds.Tables.Item("Template-" & dt.Rows(0)("PelID") & "-")
                Dim OT As New S998
                Pel.ObjTemplate = OT


                OT.Width = Val(dtt.Rows(0)("width").ToString.Replace(",", "."))
                OT.Height = Val(dtt.Rows(0)("height").ToString.Replace(",", "."))
                OT.Position = ParseXaml(CType(dtt.Rows(0)("position"), String))
                OT.LargeVG = CBool(dtt.Rows(0)("LargeVG"))
                Try
                    OT.Distances = Split(CStr(dtt.Rows(0)("Distances")), ";").ToList.ConvertAll(Of Double)(Function(i) Val(i.ToString.Replace(",", ".")))
                Catch ex As Exception
                    OT.Distances = New List(Of Double)
                End Try
                OT.PathGeo = listaPAthGeo
            ' Three codes share the C000 class, so an element saved as P014 or P015 loads into the
            ' same type and fields as C000. Unlike the S branches, this branch reads no LargeVG.
            ' After the common fields it can build up to four sub-components, C1 to C4, from
            ' prefixed column groups in the same row.
            Case "C000", "P014", "P015"
                Dim dtt As DataTable

                dtt = ds.Tables.Item("Template-" & dt.Rows(0)("PelID") & "-")
                Dim OT As New C000
                Pel.ObjTemplate = OT

                OT.Width = Val(dtt.Rows(0)("width").ToString.Replace(",", "."))
                OT.Height = Val(dtt.Rows(0)("height").ToString.Replace(",", "."))
                OT.Position = ParseXaml(CType(dtt.Rows(0)("position"), String))
                Try
                    ' Distances must be read before the C1 to C4 blocks below, because each C999
                    ' constructor receives OT.Distances. Moving this Try after them would hand the
                    ' sub-components whatever Distances held before it was loaded.
                    OT.Distances = Split(CStr(dtt.Rows(0)("Distances")), ";").ToList.ConvertAll(Of Double)(Function(i) Val(i.ToString.Replace(",", ".")))
                Catch ex As Exception
                    OT.Distances = New List(Of Double)
                End Try
                OT.PathGeo = listaPAthGeo

                ' A code of "0" marks an unused slot, and that slot's property is left unassigned.
                ' Each slot is tested on its own, so slot 3 can be filled while slot 2 is "0".
                If dtt.Rows(0)("C1Code") <> "0" Then
                    ' The arguments must stay in the order the C999 constructor takes them. That
                    ' order is the code as text, the layer as an Integer, the template's
                    ' Distances, then C1P1 to C1P10, each converted with the comma-to-dot Val
                    ' rule. None of these reads is guarded. A slot with a non-zero code but a
                    ' missing layer or parameter column throws, and the slots after it are never
                    ' reached.
                    OT.C1 = New C999(CStr(dtt.Rows(0)("C1Code")), CInt(dtt.Rows(0)("C1Layer")), OT.Distances, Val(dtt.Rows(0)("C1P1").ToString.Replace(",", ".")), Val(dtt.Rows(0)("C1P2").ToString.Replace(",", ".")), Val(dtt.Rows(0)("C1P3").ToString.Replace(",", ".")), Val(dtt.Rows(0)("C1P4").ToString.Replace(",", ".")), Val(dtt.Rows(0)("C1P5").ToString.Replace(",", ".")), Val(dtt.Rows(0)("C1P6").ToString.Replace(",", ".")), Val(dtt.Rows(0)("C1P7").ToString.Replace(",", ".")), Val(dtt.Rows(0)("C1P8").ToString.Replace(",", ".")), Val(dtt.Rows(0)("C1P9").ToString.Replace(",", ".")), Val(dtt.Rows(0)("C1P10").ToString.Replace(",", ".")))
                End If


                ' Slot 2 follows the same pattern with the C2 columns, and it still gets the same
                ' OT.Distances as slot 1.
                If dtt.Rows(0)("C2Code") <> "0" Then
                    OT.C2 = New C999(CStr(dtt.Rows(0)("C2Code")), CInt(dtt.Rows(0)("C2Layer")), OT.Distances, Val(dtt.Rows(0)("C2P1").ToString.Replace(",", ".")), Val(dtt.Rows(0)("C2P2").ToString.Replace(",", ".")), Val(dtt.Rows(0)("C2P3").ToString.Replace(",", ".")), Val(dtt.Rows(0)("C2P4").ToString.Replace(",", ".")), Val(dtt.Rows(0)("C2P5").ToString.Replace(",", ".")), Val(dtt.Rows(0)("C2P6").ToString.Replace(",", ".")), Val(dtt.Rows(0)("C2P7").ToString.Replace(",", ".")), Val(dtt.Rows(0)("C2P8").ToString.Replace(",", ".")), Val(dtt.Rows(0)("C2P9").ToString.Replace(",", ".")), Val(dtt.Rows(0)("C2P10").ToString.Replace(",", ".")))
                End If

                ' Slot 3 reads the C3 columns in the same order: code, layer, Distances, then ten
                ' numeric parameters.
                If dtt.Rows(0)("C3Code") <> "0" Then
                    OT.C3 = New C999(CStr(dtt.Rows(0)("C3Code")), CInt(dtt.Rows(0)("C3Layer")), OT.Distances, Val(dtt.Rows(0)("C3P1").ToString.Replace(",", ".")), Val(dtt.Rows(0)("C3P2").ToString.Replace(",", ".")), Val(dtt.Rows(0)("C3P3").ToString.Replace(",", ".")), Val(dtt.Rows(0)("C3P4").ToString.Replace(",", ".")), Val(dtt.Rows(0)("C3P5").ToString.Replace(",", ".")), Val(dtt.Rows(0)("C3P6").ToString.Replace(",", ".")), Val(dtt.Rows(0)("C3P7").ToString.Replace(",", ".")), Val(dtt.Rows(0)("C3P8").ToString.Replace(",", ".")), Val(dtt.Rows(0)("C3P9").ToString.Replace(",", ".")), Val(dtt.Rows(0)("C3P10").ToString.Replace(",", ".")))
                End If

                ' Slot 4 is the last. A fifth slot would need both its own columns in the table
                ' and a new block here.
                If dtt.Rows(0)("C4Code") <> "0" Then
                    OT.C4 = New C999(CStr(dtt.Rows(0)("C4Code")), CInt(dtt.Rows(0)("C4Layer")), OT.Distances, Val(dtt.Rows(0)("C4P1").ToString.Replace(",", ".")), Val(dtt.Rows(0)("C4P2").ToString.Replace(",", ".")), Val(dtt.Rows(0)("C4P3").ToString.Replace(",", ".")), Val(dtt.Rows(0)("C4P4").ToString.Replace(",", ".")), Val(dtt.Rows(0)("C4P5").ToString.Replace(",", ".")), Val(dtt.Rows(0)("C4P6").ToString.Replace(",", ".")), Val(dtt.Rows(0)("C4P7").ToString.Replace(",", ".")), Val(dtt.Rows(0)("C4P8").ToString.Replace(",", ".")), Val(dtt.Rows(0)("C4P9").ToString.Replace(",", ".")), Val(dtt.Rows(0)("C4P10").ToString.Replace(",", ".")))
                End If

            ' X001 adds three numeric parameters, P1 to P3, to the common fields. These are read
            ' without a Try, so a missing P column throws; only Distances is guarded. No LargeVG
            ' is read in any X branch.
            Case "X001"
                Dim dtt As DataTable

                dtt = ds.Tables.Item("Template-" & dt.Rows(0)("PelID") & "-")
                Dim OT As New X001
                Pel.ObjTemplate = OT
                OT.Width = Val(dtt.Rows(0)("width").ToString.Replace(",", "."))
                OT.Height = Val(dtt.Rows(0)("height").ToString.Replace(",", "."))
                OT.Position = ParseXaml(CType(dtt.Rows(0)("position"), String))
                OT.P1 = Val(dtt.Rows(0)("P1").ToString.Replace(",", "."))
                OT.P2 = Val(dtt.Rows(0)("P2").ToString.Replace(",", "."))
                OT.P3 = Val(dtt.Rows(0)("P3").ToString.Replace(",", "."))
                Try
                    OT.Distances = Split(CStr(dtt.Rows(0)("Distances")), ";").ToList.ConvertAll(Of Double)(Function(i) Val(i.ToString.Replace(",", ".")))
                Catch ex As Exception
                    OT.Distances = New List(Of Double)
                End Try
                OT.PathGeo = listaPAthGeo
            ' X003 is listed before X002, which has no effect on matching. It reads the same three
            ' parameters as X001.
            Case "X003"
                Dim dtt As DataTable

                dtt = ds.Tables.Item("Template-" & dt.Rows(0)("PelID") & "-")
                Dim OT As New X003
                Pel.ObjTemplate = OT
                OT.Width = Val(dtt.Rows(0)("width").ToString.Replace(",", "."))
                OT.Height = Val(dtt.Rows(0)("height").ToString.Replace(",", "."))
                OT.Position = ParseXaml(CType(dtt.Rows(0)("position"), String))
                OT.P1 = Val(dtt.Rows(0)("P1").ToString.Replace(",", "."))
                OT.P2 = Val(dtt.Rows(0)("P2").ToString.Replace(",", "."))
                OT.P3 = Val(dtt.Rows(0)("P3").ToString.Replace(",", "."))
                Try
                    OT.Distances = Split(CStr(dtt.Rows(0)("Distances")), ";").ToList.ConvertAll(Of Double)(Function(i) Val(i.ToString.Replace(",", ".")))
                Catch ex As Exception
                    OT.Distances = New List(Of Double)
                End Try
                OT.PathGeo = listaPAthGeo

            ' X002 reads P1 to P3 with no fallbacks, like X001 and X003.
            Case "X002"
                Dim dtt As DataTable

                dtt = ds.Tables.Item("Template-" & dt.Rows(0)("PelID") & "-")
                Dim OT As New X002
                Pel.ObjTemplate = OT
                OT.Width = Val(dtt.Rows(0)("width").ToString.Replace(",", "."))
                OT.Height = Val(dtt.Rows(0)("height").ToString.Replace(",", "."))
                OT.Position = ParseXaml(CType(dtt.Rows(0)("position"), String))
                OT.P1 = Val(dtt.Rows(0)("P1").ToString.Replace(",", "."))
                OT.P2 = Val(dtt.Rows(0)("P2").ToString.Replace(",", "."))
                OT.P3 = Val(dtt.Rows(0)("P3").ToString.Replace(",", "."))
                Try
                    OT.Distances = Split(CStr(dtt.Rows(0)("Distances")), ";").ToList.ConvertAll(Of Double)(Function(i) Val(i.ToString.Replace(",", ".")))
                Catch ex As Exception
                    OT.Distances = New List(Of Double)
                End Try
                OT.PathGeo = listaPAthGeo
            ' X004 reads only P1. Any P2 or P3 columns the table may have are ignored for this
            ' type.
            Case "X004"
                Dim dtt As DataTable

                dtt = ds.Tables.Item("Template-" & dt.Rows(0)("PelID") & "-")
                Dim OT As New X004
                Pel.ObjTemplate = OT
                OT.Width = Val(dtt.Rows(0)("width").ToString.Replace(",", "."))
                OT.Height = Val(dtt.Rows(0)("height").ToString.Replace(",", "."))
                OT.Position = ParseXaml(CType(dtt.Rows(0)("position"), String))
                OT.P1 = Val(dtt.Rows(0)("P1").ToString.Replace(",", "."))
                Try
                    OT.Distances = Split(CStr(dtt.Rows(0)("Distances")), ";").ToList.ConvertAll(Of Double)(Function(i) Val(i.ToString.Replace(",", ".")))
                Catch ex As Exception
                    OT.Distances = New List(Of Double)
                End Try
                OT.PathGeo = listaPAthGeo
            ' X005 has the same single-parameter layout as X004.
            Case "X005"
                Dim dtt As DataTable

                dtt = ds.Tables.Item("Template-" & dt.Rows(0)("PelID") & "-")
                Dim OT As New X005
                Pel.ObjTemplate = OT
                OT.Width = Val(dtt.Rows(0)("width").ToString.Replace(",", "."))
                OT.Height = Val(dtt.Rows(0)("height").ToString.Replace(",", "."))
                OT.Position = ParseXaml(CType(dtt.Rows(0)("position"), String))
                OT.P1 = Val(dtt.Rows(0)("P1").ToString.Replace(",", "."))
                Try
                    OT.Distances = Split(CStr(dtt.Rows(0)("Distances")), ";").ToList.ConvertAll(Of Double)(Function(i) Val(i.ToString.Replace(",", ".")))
                Catch ex As Exception
                    OT.Distances = New List(Of Double)
                End Try
                OT.PathGeo = listaPAthGeo
            ' X006 reads P1 to P3, all required.
            Case "X006"
                Dim dtt As DataTable

                dtt = ds.Tables.Item("Template-" & dt.Rows(0)("PelID") & "-")
                Dim OT As New X006
                Pel.ObjTemplate = OT
                OT.Width = Val(dtt.Rows(0)("width").ToString.Replace(",", "."))
                OT.Height = Val(dtt.Rows(0)("height").ToString.Replace(",", "."))
                OT.Position = ParseXaml(CType(dtt.Rows(0)("position"), String))
                OT.P1 = Val(dtt.Rows(0)("P1").ToString.Replace(",", "."))
                OT.P2 = Val(dtt.Rows(0)("P2").ToString.Replace(",", "."))
                OT.P3 = Val(dtt.Rows(0)("P3").ToString.Replace(",", "."))
                Try
                    OT.Distances = Split(CStr(dtt.Rows(0)("Distances")), ";").ToList.ConvertAll(Of Double)(Function(i) Val(i.ToString.Replace(",", ".")))
                Catch ex As Exception
                    OT.Distances = New List(Of Double)
                End Try
                OT.PathGeo = listaPAthGeo
            ' X007 has the same three-parameter layout as X006.
            Case "X007"
                Dim dtt As DataTable

                dtt = ds.Tables.Item("Template-" & dt.Rows(0)("PelID") & "-")
                Dim OT As New X007
                Pel.ObjTemplate = OT
                OT.Width = Val(dtt.Rows(0)("width").ToString.Replace(",", "."))
                OT.Height = Val(dtt.Rows(0)("height").ToString.Replace(",", "."))
                OT.Position = ParseXaml(CType(dtt.Rows(0)("position"), String))
                OT.P1 = Val(dtt.Rows(0)("P1").ToString.Replace(",", "."))
                OT.P2 = Val(dtt.Rows(0)("P2").ToString.Replace(",", "."))
                OT.P3 = Val(dtt.Rows(0)("P3").ToString.Replace(",", "."))
                Try
                    OT.Distances = Split(CStr(dtt.Rows(0)("Distances")), ";").ToList.ConvertAll(Of Double)(Function(i) Val(i.ToString.Replace(",", ".")))
                Catch ex As Exception
                    OT.Distances = New List(Of Double)
                End Try
                OT.PathGeo = listaPAthGeo
            ' X008 has the same three-parameter layout as X006 and X007.
            Case "X008"
                Dim dtt As DataTable

                dtt = ds.Tables.Item("Template-" & dt.Rows(0)("PelID") & "-")
                Dim OT As New X008
                Pel.ObjTemplate = OT
                OT.Width = Val(dtt.Rows(0)("width").ToString.Replace(",", "."))
                OT.Height = Val(dtt.Rows(0)("height").ToString.Replace(",", "."))
                OT.Position = ParseXaml(CType(dtt.Rows(0)("position"), String))
                OT.P1 = Val(dtt.Rows(0)("P1").ToString.Replace(",", "."))
                OT.P2 = Val(dtt.Rows(0)("P2").ToString.Replace(",", "."))
                OT.P3 = Val(dtt.Rows(0)("P3").ToString.Replace(",", "."))
                Try
                    OT.Distances = Split(CStr(dtt.Rows(0)("Distances")), ";").ToList.ConvertAll(Of Double)(Function(i) Val(i.ToString.Replace(",", ".")))
                Catch ex As Exception
                    OT.Distances = New List(Of Double)
                End Try
                OT.PathGeo = listaPAthGeo

            ' X009 reads just P1, like X004 and X005.
            Case "X009"
                Dim dtt As DataTable

                dtt = ds.Tables.Item("Template-" & dt.Rows(0)("PelID") & "-")
                Dim OT As New X009
                Pel.ObjTemplate = OT
                OT.Width = Val(dtt.Rows(0)("width").ToString.Replace(",", "."))
                OT.Height = Val(dtt.Rows(0)("height").ToString.Replace(",", "."))
                OT.Position = ParseXaml(CType(dtt.Rows(0)("position"), String))
                OT.P1 = Val(dtt.Rows(0)("P1").ToString.Replace(",", "."))
                Try
                    OT.Distances = Split(CStr(dtt.Rows(0)("Distances")), ";").ToList.ConvertAll(Of Double)(Function(i) Val(i.ToString.Replace(",", ".")))
                Catch ex As Exception
                    OT.Distances = New List(Of Double)
                End Try
                OT.PathGeo = listaPAthGeo
            ' X010 reads P1 to P3 with no fallback for any of them.
            Case "X010"
                Dim dtt As DataTable

                dtt = ds.Tables.Item("Template-" & dt.Rows(0)("PelID") & "-")
                Dim OT As New X010
                Pel.ObjTemplate = OT
                OT.Width = Val(dtt.Rows(0)("width").ToString.Replace(",", "."))
                OT.Height = Val(dtt.Rows(0)("height").ToString.Replace(",", "."))
                OT.Position = ParseXaml(CType(dtt.Rows(0)("position"), String))
                OT.P1 = Val(dtt.Rows(0)("P1").ToString.Replace(",", "."))
                OT.P2 = Val(dtt.Rows(0)("P2").ToString.Replace(",", "."))
                OT.P3 = Val(dtt.Rows(0)("P3").ToString.Replace(",", "."))
                Try
                    OT.Distances = Split(CStr(dtt.Rows(0)("Distances")), ";").ToList.ConvertAll(Of Double)(Function(i) Val(i.ToString.Replace(",", ".")))
                Catch ex As Exception
                    OT.Distances = New List(Of Double)
                End Try
                OT.PathGeo = listaPAthGeo
            ' X011 has the same layout as X010.
            Case "X011"
                Dim dtt As DataTable

                dtt = ds.Tables.Item("Template-" & dt.Rows(0)("PelID") & "-")
                Dim OT As New X011
                Pel.ObjTemplate = OT
                OT.Width = Val(dtt.Rows(0)("width").ToString.Replace(",", "."))
                OT.Height = Val(dtt.Rows(0)("height").ToString.Replace(",", "."))
                OT.Position = ParseXaml(CType(dtt.Rows(0)("position"), String))
                OT.P1 = Val(dtt.Rows(0)("P1").ToString.Replace(",", "."))
                OT.P2 = Val(dtt.Rows(0)("P2").ToString.Replace(",", "."))
                OT.P3 = Val(dtt.Rows(0)("P3").ToString.Replace(",", "."))
                Try
                    OT.Distances = Split(CStr(dtt.Rows(0)("Distances")), ";").ToList.ConvertAll(Of Double)(Function(i) Val(i.ToString.Replace(",", ".")))
                Catch ex As Exception
                    OT.Distances = New List(Of Double)
                End Try
                OT.PathGeo = listaPAthGeo
            ' X012 reads only P1.
            Case "X012"
                Dim dtt As DataTable

                dtt = ds.Tables.Item("Template-" & dt.Rows(0)("PelID") & "-")
                Dim OT As New X012
                Pel.ObjTemplate = OT
                OT.Width = Val(dtt.Rows(0)("width").ToString.Replace(",", "."))
                OT.Height = Val(dtt.Rows(0)("height").ToString.Replace(",", "."))
                OT.Position = ParseXaml(CType(dtt.Rows(0)("position"), String))
                OT.P1 = Val(dtt.Rows(0)("P1").ToString.Replace(",", "."))
                Try
                    OT.Distances = Split(CStr(dtt.Rows(0)("Distances")), ";").ToList.ConvertAll(Of Double)(Function(i) Val(i.ToString.Replace(",", ".")))
                Catch ex As Exception
                    OT.Distances = New List(Of Double)
                End Try
                OT.PathGeo = listaPAthGeo
            ' X013 reads P1 and P2, and both must be present, unlike the optional P2 in X014 to
            ' X021 and X026.
            Case "X013"
                Dim dtt As DataTable

                dtt = ds.Tables.Item("Template-" & dt.Rows(0)("PelID") & "-")
                Dim OT As New X013
                Pel.ObjTemplate = OT
                OT.Width = Val(dtt.Rows(0)("width").ToString.Replace(",", "."))
                OT.Height = Val(dtt.Rows(0)("height").ToString.Replace(",", "."))
                OT.Position = ParseXaml(CType(dtt.Rows(0)("position"), String))
                OT.P1 = Val(dtt.Rows(0)("P1").ToString.Replace(",", "."))
                OT.P2 = Val(dtt.Rows(0)("P2").ToString.Replace(",", "."))
                Try
                    OT.Distances = Split(CStr(dtt.Rows(0)("Distances")), ";").ToList.ConvertAll(Of Double)(Function(i) Val(i.ToString.Replace(",", ".")))
                Catch ex As Exception
                    OT.Distances = New List(Of Double)
                End Try
                OT.PathGeo = listaPAthGeo
            ' X014 is the only branch whose fallback value is computed from other fields rather
            ' than set to a constant.
            Case "X014"
                Dim dtt As DataTable

                dtt = ds.Tables.Item("Template-" & dt.Rows(0)("PelID") & "-")
                Dim OT As New X014
                Pel.ObjTemplate = OT
                OT.Width = Val(dtt.Rows(0)("width").ToString.Replace(",", "."))
                OT.Height = Val(dtt.Rows(0)("height").ToString.Replace(",", "."))
                OT.Position = ParseXaml(CType(dtt.Rows(0)("position"), String))
                OT.P1 = Val(dtt.Rows(0)("P1").ToString.Replace(",", "."))
                Try
                    OT.P2 = Val(dtt.Rows(0)("P2").ToString.Replace(",", "."))
                Catch ex As Exception
                    ' If the P2 column is absent, the indexer throws and P2 is derived as half of
                    ' what width leaves after P1. With Width 100 and P1 40, P2 becomes (100 − 40)
                    ' / 2 = 30, and with P1 larger than Width the result is negative. This depends
                    ' on Width and P1 being assigned above, so those reads must stay before this
                    ' Try.
                    OT.P2 = (OT.Width - OT.P1) / 2
                End Try
                Try
                    OT.Distances = Split(CStr(dtt.Rows(0)("Distances")), ";").ToList.ConvertAll(Of Double)(Function(i) Val(i.ToString.Replace(",", ".")))
                Catch ex As Exception
                    OT.Distances = New List(Of Double)
                End Try
                OT.PathGeo = listaPAthGeo
            ' X015 reads P1 as required and P2 as optional.
            Case "X015"
                Dim dtt As DataTable

                dtt = ds.Tables.Item("Template-" & dt.Rows(0)("PelID") & "-")
                Dim OT As New X015
                Pel.ObjTemplate = OT
                OT.Width = Val(dtt.Rows(0)("width").ToString.Replace(",", "."))
                OT.Height = Val(dtt.Rows(0)("height").ToString.Replace(",", "."))
                OT.Position = ParseXaml(CType(dtt.Rows(0)("position"), String))
                OT.P1 = Val(dtt.Rows(0)("P1").ToString.Replace(",", "."))
                Try
                    OT.P2 = Val(dtt.Rows(0)("P2").ToString.Replace(",", "."))
                Catch ex As Exception
                    ' A missing P2 column falls back to 0. Val already returns 0 for text it
                    ' cannot read, so a missing column and unreadable text end up with the same
                    ' value.
                    OT.P2 = 0
                End Try

                Try
                    OT.Distances = Split(CStr(dtt.Rows(0)("Distances")), ";").ToList.ConvertAll(Of Double)(Function(i) Val(i.ToString.Replace(",", ".")))
                Catch ex As Exception
                    OT.Distances = New List(Of Double)
                End Try
                OT.PathGeo = listaPAthGeo
            ' X016 has the same layout as X015: P1 required, P2 optional with 0 as the default.
            Case "X016"
                Dim dtt As DataTable

                dtt = ds.Tables.Item("Template-" & dt.Rows(0)("PelID") & "-")
                Dim OT As New X016
                Pel.ObjTemplate = OT
                OT.Width = Val(dtt.Rows(0)("width").ToString.Replace(",", "."))
                OT.Height = Val(dtt.Rows(0)("height").ToString.Replace(",", "."))
                OT.Position = ParseXaml(CType(dtt.Rows(0)("position"), String))
                OT.P1 = Val(dtt.Rows(0)("P1").ToString.Replace(",", "."))
                Try
                    OT.P2 = Val(dtt.Rows(0)("P2").ToString.Replace(",", "."))
                Catch ex As Exception
                    OT.P2 = 0
                End Try

                Try
                    OT.Distances = Split(CStr(dtt.Rows(0)("Distances")), ";").ToList.ConvertAll(Of Double)(Function(i) Val(i.ToString.Replace(",", ".")))
                Catch ex As Exception
                    OT.Distances = New List(Of Double)
                End Try
                OT.PathGeo = listaPAthGeo
            ' X017 creates an X016, not a class of its own. It and X018 to X021 load the same
            ' fields as X016, so any code that tests the template's type sees X016 for all six
            ' codes.
            Case "X017"
                Dim dtt As DataTable

                dtt = ds.Tables.Item("Template-" & dt.Rows(0)("PelID") & "-")
                Dim OT As New X016
                Pel.ObjTemplate = OT
                OT.Width = Val(dtt.Rows(0)("width").ToString.Replace(",", "."))
                OT.Height = Val(dtt.Rows(0)("height").ToString.Replace(",", "."))
                OT.Position = ParseXaml(CType(dtt.Rows(0)("position"), String))
                OT.P1 = Val(dtt.Rows(0)("P1").ToString.Replace(",", "."))
                Try
                    OT.P2 = Val(dtt.Rows(0)("P2").ToString.Replace(",", "."))
                Catch ex As Exception
                    OT.P2 = 0
                End Try
                Try
                    OT.Distances = Split(CStr(dtt.Rows(0)("Distances")), ";").ToList.ConvertAll(Of Double)(Function(i) Val(i.ToString.Replace(",", ".")))
                Catch ex As Exception
                    OT.Distances = New List(Of Double)
                End Try
                OT.PathGeo = listaPAthGeo
            ' X018 is another code that loads into an X016 with an optional P2.
            Case "X018"
                Dim dtt As DataTable

                dtt = ds.Tables.Item("Template-" & dt.Rows(0)("PelID") & "-")
                Dim OT As New X016
                Pel.ObjTemplate = OT
                OT.Width = Val(dtt.Rows(0)("width").ToString.Replace(",", "."))
                OT.Height = Val(dtt.Rows(0)("height").ToString.Replace(",", "."))
                OT.Position = ParseXaml(CType(dtt.Rows(0)("position"), String))
                OT.P1 = Val(dtt.Rows(0)("P1").ToString.Replace(",", "."))
                Try
                    OT.P2 = Val(dtt.Rows(0)("P2").ToString.Replace(",", "."))
                Catch ex As Exception
                    OT.P2 = 0
                End Try
                Try
                    OT.Distances = Split(CStr(dtt.Rows(0)("Distances")), ";").ToList.ConvertAll(Of Double)(Function(i) Val(i.ToString.Replace(",", ".")))
                Catch ex As Exception
                    OT.Distances = New List(Of Double)
                End Try
                OT.PathGeo = listaPAthGeo
            ' X019 also creates an X016 and reads P1 and an optional P2.
            Case "X019"
                Dim dtt As DataTable

                dtt = ds.Tables.Item("Template-" & dt.Rows(0)("PelID") & "-")
                Dim OT As New X016
                Pel.ObjTemplate = OT
                OT.Width = Val(dtt.Rows(0)("width").ToString.Replace(",", "."))
                OT.Height = Val(dtt.Rows(0)("height").ToString.Replace(",", "."))
                OT.Position = ParseXaml(CType(dtt.Rows(0)("position"), String))
                OT.P1 = Val(dtt.Rows(0)("P1").ToString.Replace(",", "."))
                Try
                    OT.P2 = Val(dtt.Rows(0)("P2").ToString.Replace(",", "."))
                Catch ex As Exception
                    OT.P2 = 0
                End Try
                Try
                    OT.Distances = Split(CStr(dtt.Rows(0)("Distances")), ";").ToList.ConvertAll(Of Double)(Function(i) Val(i.ToString.Replace(",", ".")))
                Catch ex As Exception
                    OT.Distances = New List(Of Double)
                End Try
                OT.PathGeo = listaPAthGeo
            ' X020 follows the X016 layout as well.
            Case "X020"
                Dim dtt As DataTable

                dtt = ds.Tables.Item("Template-" & dt.Rows(0)("PelID") & "-")
                Dim OT As New X016
                Pel.ObjTemplate = OT
                OT.Width = Val(dtt.Rows(0)("width").ToString.Replace(",", "."))
                OT.Height = Val(dtt.Rows(0)("height").ToString.Replace(",", "."))
                OT.Position = ParseXaml(CType(dtt.Rows(0)("position"), String))
                OT.P1 = Val(dtt.Rows(0)("P1").ToString.Replace(",", "."))
                Try
                    OT.P2 = Val(dtt.Rows(0)("P2").ToString.Replace(",", "."))
                Catch ex As Exception
                    OT.P2 = 0
                End Try
                Try
                    OT.Distances = Split(CStr(dtt.Rows(0)("Distances")), ";").ToList.ConvertAll(Of Double)(Function(i) Val(i.ToString.Replace(",", ".")))
                Catch ex As Exception
                    OT.Distances = New List(Of Double)
                End Try
                OT.PathGeo = listaPAthGeo
            ' X021 is the last code mapped onto X016.
            Case "X021"
                Dim dtt As DataTable

                dtt = ds.Tables.Item("Template-" & dt.Rows(0)("PelID") & "-")
                Dim OT As New X016
                Pel.ObjTemplate = OT
                OT.Width = Val(dtt.Rows(0)("width").ToString.Replace(",", "."))
                OT.Height = Val(dtt.Rows(0)("height").ToString.Replace(",", "."))
                OT.Position = ParseXaml(CType(dtt.Rows(0)("position"), String))
                OT.P1 = Val(dtt.Rows(0)("P1").ToString.Replace(",", "."))
                Try
                    OT.P2 = Val(dtt.Rows(0)("P2").ToString.Replace(",", "."))
                Catch ex As Exception
                    OT.P2 = 0
                End Try
                Try
                    OT.Distances = Split(CStr(dtt.Rows(0)("Distances")), ";").ToList.ConvertAll(Of Double)(Function(i) Val(i.ToString.Replace(",", ".")))
                Catch ex As Exception
                    OT.Distances = New List(Of Double)
                End Try
                OT.PathGeo = listaPAthGeo
            ' X022 has its own class and requires both P1 and P2; there is no fallback for P2
            ' here.
            Case "X022"
                Dim dtt As DataTable

                dtt = ds.Tables.Item("Template-" & dt.Rows(0)("PelID") & "-")
                Dim OT As New X022
                Pel.ObjTemplate = OT
                OT.Width = Val(dtt.Rows(0)("width").ToString.Replace(",", "."))
                OT.Height = Val(dtt.Rows(0)("height").ToString.Replace(",", "."))
                OT.Position = ParseXaml(CType(dtt.Rows(0)("position"), String))
                OT.P1 = Val(dtt.Rows(0)("P1").ToString.Replace(",", "."))
                OT.P2 = Val(dtt.Rows(0)("P2").ToString.Replace(",", "."))
                Try
                    OT.Distances = Split(CStr(dtt.Rows(0)("Distances")), ";").ToList.ConvertAll(Of Double)(Function(i) Val(i.ToString.Replace(",", ".")))
                Catch ex As Exception
                    OT.Distances = New List(Of Double)
                End Try
                OT.PathGeo = listaPAthGeo
            ' X023 reads P1 to P3, all required.
            Case "X023"
                Dim dtt As DataTable

                dtt = ds.Tables.Item("Template-" & dt.Rows(0)("PelID") & "-")
                Dim OT As New X023
                Pel.ObjTemplate = OT
                OT.Width = Val(dtt.Rows(0)("width").ToString.Replace(",", "."))
                OT.Height = Val(dtt.Rows(0)("height").ToString.Replace(",", "."))
                OT.Position = ParseXaml(CType(dtt.Rows(0)("position"), String))
                OT.P1 = Val(dtt.Rows(0)("P1").ToString.Replace(",", "."))
                OT.P2 = Val(dtt.Rows(0)("P2").ToString.Replace(",", "."))
                OT.P3 = Val(dtt.Rows(0)("P3").ToString.Replace(",", "."))
                Try
                    OT.Distances = Split(CStr(dtt.Rows(0)("Distances")), ";").ToList.ConvertAll(Of Double)(Function(i) Val(i.ToString.Replace(",", ".")))
                Catch ex As Exception
                    OT.Distances = New List(Of Double)
                End Try
                OT.PathGeo = listaPAthGeo
            ' X024 reads five parameters. P1 to P3 are always required, and P4 and P5 can be
            ' missing.
            Case "X024"
                Dim dtt As DataTable

                dtt = ds.Tables.Item("Template-" & dt.Rows(0)("PelID") & "-")
                Dim OT As New X024
                Pel.ObjTemplate = OT
                OT.Width = Val(dtt.Rows(0)("width").ToString.Replace(",", "."))
                OT.Height = Val(dtt.Rows(0)("height").ToString.Replace(",", "."))
                OT.Position = ParseXaml(CType(dtt.Rows(0)("position"), String))
                OT.P1 = Val(dtt.Rows(0)("P1").ToString.Replace(",", "."))
                OT.P2 = Val(dtt.Rows(0)("P2").ToString.Replace(",", "."))
                OT.P3 = Val(dtt.Rows(0)("P3").ToString.Replace(",", "."))
                ' Files saved before X024 stored P4 and P5 have only P1 to P3; they load as before.
                OT.P4 = Val(dtt.Rows(0)(If(dtt.Columns.Contains("P4"), "P4", "P3")).ToString.Replace(",", "."))
                ' P5 is checked separately from P4. A table with P4 but no P5 gets its own P4 and
                ' P3's value for P5. With P3 = 12 and neither newer column present, both P4 and P5
                ' become 12.
                OT.P5 = Val(dtt.Rows(0)(If(dtt.Columns.Contains("P5"), "P5", "P3")).ToString.Replace(",", "."))
                Try
                    OT.Distances = Split(CStr(dtt.Rows(0)("Distances")), ";").ToList.ConvertAll(Of Double)(Function(i) Val(i.ToString.Replace(",", ".")))
                Catch ex As Exception
                    OT.Distances = New List(Of Double)
                End Try
                OT.PathGeo = listaPAthGeo
            ' X025 reads eight parameters, P1 to P8, with no fallbacks. An older table missing any
            ' of them stops the load here.
            Case "X025"
                Dim dtt As DataTable

                dtt = ds.Tables.Item("Template-" & dt.Rows(0)("PelID") & "-")
                Dim OT As New X025
                Pel.ObjTemplate = OT
                OT.Width = Val(dtt.Rows(0)("width").ToString.Replace(",", "."))
                OT.Height = Val(dtt.Rows(0)("height").ToString.Replace(",", "."))
                OT.Position = ParseXaml(CType(dtt.Rows(0)("position"), String))
                OT.P1 = Val(dtt.Rows(0)("P1").ToString.Replace(",", "."))
                OT.P2 = Val(dtt.Rows(0)("P2").ToString.Replace(",", "."))
                OT.P3 = Val(dtt.Rows(0)("P3").ToString.Replace(",", "."))
                OT.P4 = Val(dtt.Rows(0)("P4").ToString.Replace(",", "."))
                OT.P5 = Val(dtt.Rows(0)("P5").ToString.Replace(",", "."))
                OT.P6 = Val(dtt.Rows(0)("P6").ToString.Replace(",", "."))
                OT.P7 = Val(dtt.Rows(0)("P7").ToString.Replace(",", "."))
                OT.P8 = Val(dtt.Rows(0)("P8").ToString.Replace(",", "."))
                Try
                    OT.Distances = Split(CStr(dtt.Rows(0)("Distances")), ";").ToList.ConvertAll(Of Double)(Function(i) Val(i.ToString.Replace(",", ".")))
                Catch ex As Exception
                    OT.Distances = New List(Of Double)
                End Try
                OT.PathGeo = listaPAthGeo
            ' X026 has the same pattern as X015 and X016: P1 required, P2 defaulting to 0 when its
            ' column is absent.
            Case "X026"
                Dim dtt As DataTable

                dtt = ds.Tables.Item("Template-" & dt.Rows(0)("PelID") & "-")
                Dim OT As New X026
                Pel.ObjTemplate = OT
                OT.Width = Val(dtt.Rows(0)("width").ToString.Replace(",", "."))
                OT.Height = Val(dtt.Rows(0)("height").ToString.Replace(",", "."))
                OT.Position = ParseXaml(CType(dtt.Rows(0)("position"), String))
                OT.P1 = Val(dtt.Rows(0)("P1").ToString.Replace(",", "."))
                Try
                    OT.P2 = Val(dtt.Rows(0)("P2").ToString.Replace(",", "."))
                Catch ex As Exception
                    OT.P2 = 0
                End Try
                Try
                    OT.Distances = Split(CStr(dtt.Rows(0)("Distances")), ";").ToList.ConvertAll(Of Double)(Function(i) Val(i.ToString.Replace(",", ".")))
                Catch ex As Exception
                    OT.Distances = New List(Of Double)
                End Try
                OT.PathGeo = listaPAthGeo
            ' X027 reads only P1 alongside the common fields.
            Case "X027"
                Dim dtt As DataTable

                dtt = ds.Tables.Item("Template-" & dt.Rows(0)("PelID") & "-")
                Dim OT As New X027
                Pel.ObjTemplate = OT
                OT.Width = Val(dtt.Rows(0)("width").ToString.Replace(",", "."))
                OT.Height = Val(dtt.Rows(0)("height").ToString.Replace(",", "."))
                OT.Position = ParseXaml(CType(dtt.Rows(0)("position"), String))
                OT.P1 = Val(dtt.Rows(0)("P1").ToString.Replace(",", "."))
                Try
                    OT.Distances = Split(CStr(dtt.Rows(0)("Distances")), ";").ToList.ConvertAll(Of Double)(Function(i) Val(i.ToString.Replace(",", ".")))
                Catch ex As Exception
                    OT.Distances = New List(Of Double)
                End Try
                OT.PathGeo = listaPAthGeo
            ' The M branches share one layout: the common fields plus a run of required P columns
            ' starting at P1, with no fallbacks. They differ only in how many columns they read.
            ' M001 reads P1 to P3.
            Case "M001"
                Dim dtt As DataTable

                dtt = ds.Tables.Item("Template-" & dt.Rows(0)("PelID") & "-")
                Dim OT As New M001
                Pel.ObjTemplate = OT
                OT.Width = Val(dtt.Rows(0)("width").ToString.Replace(",", "."))
                OT.Height = Val(dtt.Rows(0)("height").ToString.Replace(",", "."))
                OT.Position = ParseXaml(CType(dtt.Rows(0)("position"), String))
                OT.P1 = Val(dtt.Rows(0)("P1").ToString.Replace(",", "."))
                OT.P2 = Val(dtt.Rows(0)("P2").ToString.Replace(",", "."))
                OT.P3 = Val(dtt.Rows(0)("P3").ToString.Replace(",", "."))
                Try
                    OT.Distances = Split(CStr(dtt.Rows(0)("Distances")), ";").ToList.ConvertAll(Of Double)(Function(i) Val(i.ToString.Replace(",", ".")))
                Catch ex As Exception
                    OT.Distances = New List(Of Double)
                End Try
                OT.PathGeo = listaPAthGeo
            ' M002 reads P1 to P3.
            Case "M002"
                Dim dtt As DataTable

                dtt = ds.Tables.Item("Template-" & dt.Rows(0)("PelID") & "-")
                Dim OT As New M002
                Pel.ObjTemplate = OT
                OT.Width = Val(dtt.Rows(0)("width").ToString.Replace(",", "."))
                OT.Height = Val(dtt.Rows(0)("height").ToString.Replace(",", "."))
                OT.Position = ParseXaml(CType(dtt.Rows(0)("position"), String))
                OT.P1 = Val(dtt.Rows(0)("P1").ToString.Replace(",", "."))
                OT.P2 = Val(dtt.Rows(0)("P2").ToString.Replace(",", "."))
                OT.P3 = Val(dtt.Rows(0)("P3").ToString.Replace(",", "."))
                Try
                    OT.Distances = Split(CStr(dtt.Rows(0)("Distances")), ";").ToList.ConvertAll(Of Double)(Function(i) Val(i.ToString.Replace(",", ".")))
                Catch ex As Exception
                    OT.Distances = New List(Of Double)
                End Try
                OT.PathGeo = listaPAthGeo
            ' M003 reads P1 to P3.
            Case "M003"
                Dim dtt As DataTable

                dtt = ds.Tables.Item("Template-" & dt.Rows(0)("PelID") & "-")
                Dim OT As New M003
                Pel.ObjTemplate = OT
                OT.Width = Val(dtt.Rows(0)("width").ToString.Replace(",", "."))
                OT.Height = Val(dtt.Rows(0)("height").ToString.Replace(",", "."))
                OT.Position = ParseXaml(CType(dtt.Rows(0)("position"), String))
                OT.P1 = Val(dtt.Rows(0)("P1").ToString.Replace(",", "."))
                OT.P2 = Val(dtt.Rows(0)("P2").ToString.Replace(",", "."))
                OT.P3 = Val(dtt.Rows(0)("P3").ToString.Replace(",", "."))
                Try
                    OT.Distances = Split(CStr(dtt.Rows(0)("Distances")), ";").ToList.ConvertAll(Of Double)(Function(i) Val(i.ToString.Replace(",", ".")))
                Catch ex As Exception
                    OT.Distances = New List(Of Double)
                End Try
                OT.PathGeo = listaPAthGeo
            ' M004 reads P1 to P4.
            Case "M004"
                Dim dtt As DataTable

                dtt = ds.Tables.Item("Template-" & dt.Rows(0)("PelID") & "-")
                Dim OT As New M004
                Pel.ObjTemplate = OT
                OT.Width = Val(dtt.Rows(0)("width").ToString.Replace(",", "."))
                OT.Height = Val(dtt.Rows(0)("height").ToString.Replace(",", "."))
                OT.Position = ParseXaml(CType(dtt.Rows(0)("position"), String))
                OT.P1 = Val(dtt.Rows(0)("P1").ToString.Replace(",", "."))
                OT.P2 = Val(dtt.Rows(0)("P2").ToString.Replace(",", "."))
                OT.P3 = Val(dtt.Rows(0)("P3").ToString.Replace(",", "."))
                OT.P4 = Val(dtt.Rows(0)("P4").ToString.Replace(",", "."))
                Try
                    OT.Distances = Split(CStr(dtt.Rows(0)("Distances")), ";").ToList.ConvertAll(Of Double)(Function(i) Val(i.ToString.Replace(",", ".")))
                Catch ex As Exception
                    OT.Distances = New List(Of Double)
                End Try
                OT.PathGeo = listaPAthGeo
            ' M005 reads P1 to P5.
            Case "M005"
                Dim dtt As DataTable

                dtt = ds.Tables.Item("Template-" & dt.Rows(0)("PelID") & "-")
                Dim OT As New M005
                Pel.ObjTemplate = OT
                OT.Width = Val(dtt.Rows(0)("width").ToString.Replace(",", "."))
                OT.Height = Val(dtt.Rows(0)("height").ToString.Replace(",", "."))
                OT.Position = ParseXaml(CType(dtt.Rows(0)("position"), String))
                OT.P1 = Val(dtt.Rows(0)("P1").ToString.Replace(",", "."))
                OT.P2 = Val(dtt.Rows(0)("P2").ToString.Replace(",", "."))
                OT.P3 = Val(dtt.Rows(0)("P3").ToString.Replace(",", "."))
                OT.P4 = Val(dtt.Rows(0)("P4").ToString.Replace(",", "."))
                OT.P5 = Val(dtt.Rows(0)("P5").ToString.Replace(",", "."))
                Try
                    OT.Distances = Split(CStr(dtt.Rows(0)("Distances")), ";").ToList.ConvertAll(Of Double)(Function(i) Val(i.ToString.Replace(",", ".")))
                Catch ex As Exception
                    OT.Distances = New List(Of Double)
                End Try
                OT.PathGeo = listaPAthGeo

            ' M006 reads P1 to P7.
            Case "M006"
                Dim dtt As DataTable

                dtt = ds.Tables.Item("Template-" & dt.Rows(0)("PelID") & "-")
                Dim OT As New M006
                Pel.ObjTemplate = OT
                OT.Width = Val(dtt.Rows(0)("width").ToString.Replace(",", "."))
                OT.Height = Val(dtt.Rows(0)("height").ToString.Replace(",", "."))
                OT.Position = ParseXaml(CType(dtt.Rows(0)("position"), String))
                OT.P1 = Val(dtt.Rows(0)("P1").ToString.Replace(",", "."))
                OT.P2 = Val(dtt.Rows(0)("P2").ToString.Replace(",", "."))
                OT.P3 = Val(dtt.Rows(0)("P3").ToString.Replace(",", "."))
                OT.P4 = Val(dtt.Rows(0)("P4").ToString.Replace(",", "."))
                OT.P5 = Val(dtt.Rows(0)("P5").ToString.Replace(",", "."))
                OT.P6 = Val(dtt.Rows(0)("P6").ToString.Replace(",", "."))
                OT.P7 = Val(dtt.Rows(0)("P7").ToString.Replace(",", "."))
                Try
                    OT.Distances = Split(CStr(dtt.Rows(0)("Distances")), ";").ToList.ConvertAll(Of Double)(Function(i) Val(i.ToString.Replace(",", ".")))
                Catch ex As Exception
                    OT.Distances = New List(Of Double)
                End Try
                OT.PathGeo = listaPAthGeo

            ' M007 reads P1 to P7, the same count as M006.
            Case "M007"
                Dim dtt As DataTable

                dtt = ds.Tables.Item("Template-" & dt.Rows(0)("PelID") & "-")
                Dim OT As New M007
                Pel.ObjTemplate = OT
                OT.Width = Val(dtt.Rows(0)("width").ToString.Replace(",", "."))
                OT.Height = Val(dtt.Rows(0)("height").ToString.Replace(",", "."))
                OT.Position = ParseXaml(CType(dtt.Rows(0)("position"), String))
                OT.P1 = Val(dtt.Rows(0)("P1").ToString.Replace(",", "."))
                OT.P2 = Val(dtt.Rows(0)("P2").ToString.Replace(",", "."))
                OT.P3 = Val(dtt.Rows(0)("P3").ToString.Replace(",", "."))
                OT.P4 = Val(dtt.Rows(0)("P4").ToString.Replace(",", "."))
                OT.P5 = Val(dtt.Rows(0)("P5").ToString.Replace(",", "."))
                OT.P6 = Val(dtt.Rows(0)("P6").ToString.Replace(",", "."))
                OT.P7 = Val(dtt.Rows(0)("P7").ToString.Replace(",", "."))
                Try
                    OT.Distances = Split(CStr(dtt.Rows(0)("Distances")), ";").ToList.ConvertAll(Of Double)(Function(i) Val(i.ToString.Replace(",", ".")))
                Catch ex As Exception
                    OT.Distances = New List(Of Double)
                End Try
                OT.PathGeo = listaPAthGeo
            ' M008 reads only P1 and P2.
            Case "M008"
                Dim dtt As DataTable

                dtt = ds.Tables.Item("Template-" & dt.Rows(0)("PelID") & "-")
                Dim OT As New M008
                Pel.ObjTemplate = OT
                OT.Width = Val(dtt.Rows(0)("width").ToString.Replace(",", "."))
                OT.Height = Val(dtt.Rows(0)("height").ToString.Replace(",", "."))
                OT.Position = ParseXaml(CType(dtt.Rows(0)("position"), String))
                OT.P1 = Val(dtt.Rows(0)("P1").ToString.Replace(",", "."))
                OT.P2 = Val(dtt.Rows(0)("P2").ToString.Replace(",", "."))

                Try
                    OT.Distances = Split(CStr(dtt.Rows(0)("Distances")), ";").ToList.ConvertAll(Of Double)(Function(i) Val(i.ToString.Replace(",", ".")))
                Catch ex As Exception
                    OT.Distances = New List(Of Double)
                End Try
                OT.PathGeo = listaPAthGeo
            ' M009 reads P1 and P2, like M008.
            Case "M009"
                Dim dtt As DataTable

                dtt = ds.Tables.Item("Template-" & dt.Rows(0)("PelID") & "-")
                Dim OT As New M009
                Pel.ObjTemplate = OT
                OT.Width = Val(dtt.Rows(0)("width").ToString.Replace(",", "."))
                OT.Height = Val(dtt.Rows(0)("height").ToString.Replace(",", "."))
                OT.Position = ParseXaml(CType(dtt.Rows(0)("position"), String))
                OT.P1 = Val(dtt.Rows(0)("P1").ToString.Replace(",", "."))
                OT.P2 = Val(dtt.Rows(0)("P2").ToString.Replace(",", "."))

                Try
                    OT.Distances = Split(CStr(dtt.Rows(0)("Distances")), ";").ToList.ConvertAll(Of Double)(Function(i) Val(i.ToString.Replace(",", ".")))
                Catch ex As Exception
                    OT.Distances = New List(Of Double)
                End Try
                OT.PathGeo = listaPAthGeo
            ' M010 reads P1 to P7.
            Case "M010"
                Dim dtt As DataTable

                dtt = ds.Tables.Item("Template-" & dt.Rows(0)("PelID") & "-")
                Dim OT As New M010
                Pel.ObjTemplate = OT
                OT.Width = Val(dtt.Rows(0)("width").ToString.Replace(",", "."))
                OT.Height = Val(dtt.Rows(0)("height").ToString.Replace(",", "."))
                OT.Position = ParseXaml(CType(dtt.Rows(0)("position"), String))
                OT.P1 = Val(dtt.Rows(0)("P1").ToString.Replace(",", "."))
                OT.P2 = Val(dtt.Rows(0)("P2").ToString.Replace(",", "."))
                OT.P3 = Val(dtt.Rows(0)("P3").ToString.Replace(",", "."))
                OT.P4 = Val(dtt.Rows(0)("P4").ToString.Replace(",", "."))
                OT.P5 = Val(dtt.Rows(0)("P5").ToString.Replace(",", "."))
                OT.P6 = Val(dtt.Rows(0)("P6").ToString.Replace(",", "."))
                OT.P7 = Val(dtt.Rows(0)("P7").ToString.Replace(",", "."))
                Try
                    OT.Distances = Split(CStr(dtt.Rows(0)("Distances")), ";").ToList.ConvertAll(Of Double)(Function(i) Val(i.ToString.Replace(",", ".")))
                Catch ex As Exception
                    OT.Distances = New List(Of Double)
                End Try
                OT.PathGeo = listaPAthGeo
            ' M011 reads P1 to P7.
            Case "M011"
                Dim dtt As DataTable

                dtt = ds.Tables.Item("Template-" & dt.Rows(0)("PelID") & "-")
                Dim OT As New M011
                Pel.ObjTemplate = OT
                OT.Width = Val(dtt.Rows(0)("width").ToString.Replace(",", "."))
                OT.Height = Val(dtt.Rows(0)("height").ToString.Replace(",", "."))
                OT.Position = ParseXaml(CType(dtt.Rows(0)("position"), String))
                OT.P1 = Val(dtt.Rows(0)("P1").ToString.Replace(",", "."))
                OT.P2 = Val(dtt.Rows(0)("P2").ToString.Replace(",", "."))
                OT.P3 = Val(dtt.Rows(0)("P3").ToString.Replace(",", "."))
                OT.P4 = Val(dtt.Rows(0)("P4").ToString.Replace(",", "."))
                OT.P5 = Val(dtt.Rows(0)("P5").ToString.Replace(",", "."))
                OT.P6 = Val(dtt.Rows(0)("P6").ToString.Replace(",", "."))
                OT.P7 = Val(dtt.Rows(0)("P7").ToString.Replace(",", "."))
                Try
                    OT.Distances = Split(CStr(dtt.Rows(0)("Distances")), ";").ToList.ConvertAll(Of Double)(Function(i) Val(i.ToString.Replace(",", ".")))
                Catch ex As Exception
                    OT.Distances = New List(Of Double)
                End Try
                OT.PathGeo = listaPAthGeo
            ' M012 reads P1 to P5.
            Case "M012"
                Dim dtt As DataTable

                dtt = ds.Tables.Item("Template-" & dt.Rows(0)("PelID") & "-")
                Dim OT As New M012
                Pel.ObjTemplate = OT
                OT.Width = Val(dtt.Rows(0)("width").ToString.Replace(",", "."))
                OT.Height = Val(dtt.Rows(0)("height").ToString.Replace(",", "."))
                OT.Position = ParseXaml(CType(dtt.Rows(0)("position"), String))
                OT.P1 = Val(dtt.Rows(0)("P1").ToString.Replace(",", "."))
                OT.P2 = Val(dtt.Rows(0)("P2").ToString.Replace(",", "."))
                OT.P3 = Val(dtt.Rows(0)("P3").ToString.Replace(",", "."))
                OT.P4 = Val(dtt.Rows(0)("P4").ToString.Replace(",", "."))
                OT.P5 = Val(dtt.Rows(0)("P5").ToString.Replace(",", "."))
                Try
                    OT.Distances = Split(CStr(dtt.Rows(0)("Distances")), ";").ToList.ConvertAll(Of Double)(Function(i) Val(i.ToString.Replace(",", ".")))
                Catch ex As Exception
                    OT.Distances = New List(Of Double)
                End Try
                OT.PathGeo = listaPAthGeo
            ' M013 reads P1 to P4.
            Case "M013"
                Dim dtt As DataTable

                dtt = ds.Tables.Item("Template-" & dt.Rows(0)("PelID") & "-")
                Dim OT As New M013
                Pel.ObjTemplate = OT
                OT.Width = Val(dtt.Rows(0)("width").ToString.Replace(",", "."))
                OT.Height = Val(dtt.Rows(0)("height").ToString.Replace(",", "."))
                OT.Position = ParseXaml(CType(dtt.Rows(0)("position"), String))
                OT.P1 = Val(dtt.Rows(0)("P1").ToString.Replace(",", "."))
                OT.P2 = Val(dtt.Rows(0)("P2").ToString.Replace(",", "."))
                OT.P3 = Val(dtt.Rows(0)("P3").ToString.Replace(",", "."))
                OT.P4 = Val(dtt.Rows(0)("P4").ToString.Replace(",", "."))
                Try
                    OT.Distances = Split(CStr(dtt.Rows(0)("Distances")), ";").ToList.ConvertAll(Of Double)(Function(i) Val(i.ToString.Replace(",", ".")))
                Catch ex As Exception
                    OT.Distances = New List(Of Double)
                End Try
                OT.PathGeo = listaPAthGeo
            ' M014 reads P1 to P4.
            Case "M014"
                Dim dtt As DataTable

                dtt = ds.Tables.Item("Template-" & dt.Rows(0)("PelID") & "-")
                Dim OT As New M014
                Pel.ObjTemplate = OT
                OT.Width = Val(dtt.Rows(0)("width").ToString.Replace(",", "."))
                OT.Height = Val(dtt.Rows(0)("height").ToString.Replace(",", "."))
                OT.Position = ParseXaml(CType(dtt.Rows(0)("position"), String))
                OT.P1 = Val(dtt.Rows(0)("P1").ToString.Replace(",", "."))
                OT.P2 = Val(dtt.Rows(0)("P2").ToString.Replace(",", "."))
                OT.P3 = Val(dtt.Rows(0)("P3").ToString.Replace(",", "."))
                OT.P4 = Val(dtt.Rows(0)("P4").ToString.Replace(",", "."))
                Try
                    OT.Distances = Split(CStr(dtt.Rows(0)("Distances")), ";").ToList.ConvertAll(Of Double)(Function(i) Val(i.ToString.Replace(",", ".")))
                Catch ex As Exception
                    OT.Distances = New List(Of Double)
                End Try
                OT.PathGeo = listaPAthGeo
            ' M015 reads P1 to P6.
            Case "M015"
                Dim dtt As DataTable

                dtt = ds.Tables.Item("Template-" & dt.Rows(0)("PelID") & "-")
                Dim OT As New M015
                Pel.ObjTemplate = OT
                OT.Width = Val(dtt.Rows(0)("width").ToString.Replace(",", "."))
                OT.Height = Val(dtt.Rows(0)("height").ToString.Replace(",", "."))
                OT.Position = ParseXaml(CType(dtt.Rows(0)("position"), String))
                OT.P1 = Val(dtt.Rows(0)("P1").ToString.Replace(",", "."))
                OT.P2 = Val(dtt.Rows(0)("P2").ToString.Replace(",", "."))
                OT.P3 = Val(dtt.Rows(0)("P3").ToString.Replace(",", "."))
                OT.P4 = Val(dtt.Rows(0)("P4").ToString.Replace(",", "."))
                OT.P5 = Val(dtt.Rows(0)("P5").ToString.Replace(",", "."))
                OT.P6 = Val(dtt.Rows(0)("P6").ToString.Replace(",", "."))
                Try
                    OT.Distances = Split(CStr(dtt.Rows(0)("Distances")), ";").ToList.ConvertAll(Of Double)(Function(i) Val(i.ToString.Replace(",", ".")))
                Catch ex As Exception
                    OT.Distances = New List(Of Double)
                End Try
                OT.PathGeo = listaPAthGeo
            ' M016 reads P1 to P6.
            Case "M016"
                Dim dtt As DataTable

                dtt = ds.Tables.Item("Template-" & dt.Rows(0)("PelID") & "-")
                Dim OT As New M016
                Pel.ObjTemplate = OT
                OT.Width = Val(dtt.Rows(0)("width").ToString.Replace(",", "."))
                OT.Height = Val(dtt.Rows(0)("height").ToString.Replace(",", "."))
                OT.Position = ParseXaml(CType(dtt.Rows(0)("position"), String))
                OT.P1 = Val(dtt.Rows(0)("P1").ToString.Replace(",", "."))
                OT.P2 = Val(dtt.Rows(0)("P2").ToString.Replace(",", "."))
                OT.P3 = Val(dtt.Rows(0)("P3").ToString.Replace(",", "."))
                OT.P4 = Val(dtt.Rows(0)("P4").ToString.Replace(",", "."))
                OT.P5 = Val(dtt.Rows(0)("P5").ToString.Replace(",", "."))
                OT.P6 = Val(dtt.Rows(0)("P6").ToString.Replace(",", "."))
                Try
                    OT.Distances = Split(CStr(dtt.Rows(0)("Distances")), ";").ToList.ConvertAll(Of Double)(Function(i) Val(i.ToString.Replace(",", ".")))
                Catch ex As Exception
                    OT.Distances = New List(Of Double)
                End Try
                OT.PathGeo = listaPAthGeo
            ' M017 reads P1 to P6.
            Case "M017"
                Dim dtt As DataTable

                dtt = ds.Tables.Item("Template-" & dt.Rows(0)("PelID") & "-")
                Dim OT As New M017
                Pel.ObjTemplate = OT
                OT.Width = Val(dtt.Rows(0)("width").ToString.Replace(",", "."))
                OT.Height = Val(dtt.Rows(0)("height").ToString.Replace(",", "."))
                OT.Position = ParseXaml(CType(dtt.Rows(0)("position"), String))
                OT.P1 = Val(dtt.Rows(0)("P1").ToString.Replace(",", "."))
                OT.P2 = Val(dtt.Rows(0)("P2").ToString.Replace(",", "."))
                OT.P3 = Val(dtt.Rows(0)("P3").ToString.Replace(",", "."))
                OT.P4 = Val(dtt.Rows(0)("P4").ToString.Replace(",", "."))
                OT.P5 = Val(dtt.Rows(0)("P5").ToString.Replace(",", "."))
                OT.P6 = Val(dtt.Rows(0)("P6").ToString.Replace(",", "."))
                Try
                    OT.Distances = Split(CStr(dtt.Rows(0)("Distances")), ";").ToList.ConvertAll(Of Double)(Function(i) Val(i.ToString.Replace(",", ".")))
                Catch ex As Exception
                    OT.Distances = New List(Of Double)
                End Try
                OT.PathGeo = listaPAthGeo
            ' M018 reads P1 to P8.
            Case "M018"
                Dim dtt As DataTable

                dtt = ds.Tables.Item("Template-" & dt.Rows(0)("PelID") & "-")
                Dim OT As New M018
                Pel.ObjTemplate = OT
                OT.Width = Val(dtt.Rows(0)("width").ToString.Replace(",", "."))
                OT.Height = Val(dtt.Rows(0)("height").ToString.Replace(",", "."))
                OT.Position = ParseXaml(CType(dtt.Rows(0)("position"), String))
                OT.P1 = Val(dtt.Rows(0)("P1").ToString.Replace(",", "."))
                OT.P2 = Val(dtt.Rows(0)("P2").ToString.Replace(",", "."))
                OT.P3 = Val(dtt.Rows(0)("P3").ToString.Replace(",", "."))
                OT.P4 = Val(dtt.Rows(0)("P4").ToString.Replace(",", "."))
                OT.P5 = Val(dtt.Rows(0)("P5").ToString.Replace(",", "."))
                OT.P6 = Val(dtt.Rows(0)("P6").ToString.Replace(",", "."))
                OT.P7 = Val(dtt.Rows(0)("P7").ToString.Replace(",", "."))
                OT.P8 = Val(dtt.Rows(0)("P8").ToString.Replace(",", "."))
                Try
                    OT.Distances = Split(CStr(dtt.Rows(0)("Distances")), ";").ToList.ConvertAll(Of Double)(Function(i) Val(i.ToString.Replace(",", ".")))
                Catch ex As Exception
                    OT.Distances = New List(Of Double)
                End Try
                OT.PathGeo = listaPAthGeo
            ' M019 reads P1 to P6.
            Case "M019"
                Dim dtt As DataTable

                dtt = ds.Tables.Item("Template-" & dt.Rows(0)("PelID") & "-")
                Dim OT As New M019
                Pel.ObjTemplate = OT
                OT.Width = Val(dtt.Rows(0)("width").ToString.Replace(",", "."))
                OT.Height = Val(dtt.Rows(0)("height").ToString.Replace(",", "."))
                OT.Position = ParseXaml(CType(dtt.Rows(0)("position"), String))
                OT.P1 = Val(dtt.Rows(0)("P1").ToString.Replace(",", "."))
                OT.P2 = Val(dtt.Rows(0)("P2").ToString.Replace(",", "."))
                OT.P3 = Val(dtt.Rows(0)("P3").ToString.Replace(",", "."))
                OT.P4 = Val(dtt.Rows(0)("P4").ToString.Replace(",", "."))
                OT.P5 = Val(dtt.Rows(0)("P5").ToString.Replace(",", "."))
                OT.P6 = Val(dtt.Rows(0)("P6").ToString.Replace(",", "."))
                Try
                    OT.Distances = Split(CStr(dtt.Rows(0)("Distances")), ";").ToList.ConvertAll(Of Double)(Function(i) Val(i.ToString.Replace(",", ".")))
                Catch ex As Exception
                    OT.Distances = New List(Of Double)
                End Try
                OT.PathGeo = listaPAthGeo
            ' M020 reads P1 to P3.
            Case "M020"
                Dim dtt As DataTable

                dtt = ds.Tables.Item("Template-" & dt.Rows(0)("PelID") & "-")
                Dim OT As New M020
                Pel.ObjTemplate = OT
                OT.Width = Val(dtt.Rows(0)("width").ToString.Replace(",", "."))
                OT.Height = Val(dtt.Rows(0)("height").ToString.Replace(",", "."))
                OT.Position = ParseXaml(CType(dtt.Rows(0)("position"), String))
                OT.P1 = Val(dtt.Rows(0)("P1").ToString.Replace(",", "."))
                OT.P2 = Val(dtt.Rows(0)("P2").ToString.Replace(",", "."))
                OT.P3 = Val(dtt.Rows(0)("P3").ToString.Replace(",", "."))
                Try
                    OT.Distances = Split(CStr(dtt.Rows(0)("Distances")), ";").ToList.ConvertAll(Of Double)(Function(i) Val(i.ToString.Replace(",", ".")))
                Catch ex As Exception
                    OT.Distances = New List(Of Double)
                End Try
                OT.PathGeo = listaPAthGeo
            ' M021 reads P1 to P9, the most numbered columns of any X or M branch. Every one of
            ' them must be present.
            Case "M021"
                Dim dtt As DataTable

                dtt = ds.Tables.Item("Template-" & dt.Rows(0)("PelID") & "-")
                Dim OT As New M021
                Pel.ObjTemplate = OT
                OT.Width = Val(dtt.Rows(0)("width").ToString.Replace(",", "."))
                OT.Height = Val(dtt.Rows(0)("height").ToString.Replace(",", "."))
                OT.Position = ParseXaml(CType(dtt.Rows(0)("position"), String))
                OT.P1 = Val(dtt.Rows(0)("P1").ToString.Replace(",", "."))
                OT.P2 = Val(dtt.Rows(0)("P2").ToString.Replace(",", "."))
                OT.P3 = Val(dtt.Rows(0)("P3").ToString.Replace(",", "."))
                OT.P4 = Val(dtt.Rows(0)("P4").ToString.Replace(",", "."))
                OT.P5 = Val(dtt.Rows(0)("P5").ToString.Replace(",", "."))
                OT.P6 = Val(dtt.Rows(0)("P6").ToString.Replace(",", "."))
                OT.P7 = Val(dtt.Rows(0)("P7").ToString.Replace(",", "."))
                OT.P8 = Val(dtt.Rows(0)("P8").ToString.Replace(",", "."))
                OT.P9 = Val(dtt.Rows(0)("P9").ToString.Replace(",", "."))
                Try
                    OT.Distances = Split(CStr(dtt.Rows(0)("Distances")), ";").ToList.ConvertAll(Of Double)(Function(i) Val(i.ToString.Replace(",", ".")))
                Catch ex As Exception
                    OT.Distances = New List(Of Double)
                End Try
                OT.PathGeo = listaPAthGeo
            ' F000 adds P1, P2 and two corner paths to the common fields. It is the only branch
            ' here that calls ParseXaml more than once.
            Case "F000"
                Dim dtt As DataTable

                dtt = ds.Tables.Item("Template-" & dt.Rows(0)("PelID") & "-")
                Dim OT As New F000
                Pel.ObjTemplate = OT
                OT.Width = Val(dtt.Rows(0)("width").ToString.Replace(",", "."))
                OT.Height = Val(dtt.Rows(0)("height").ToString.Replace(",", "."))
                OT.Position = ParseXaml(CType(dtt.Rows(0)("position"), String))
                OT.P1 = Val(dtt.Rows(0)("P1").ToString.Replace(",", "."))
                OT.P2 = Val(dtt.Rows(0)("P2").ToString.Replace(",", "."))
                ' Each corner path is stored as XAML text, checked and parsed by ParseXaml, then
                ' passed to TrasformGeo.ToLineSegment. Neither read is guarded. A missing column
                ' or a rejected fragment throws after width, height, position, P1 and P2 are
                ' already set, and Distances and PathGeo are then never assigned.
                OT.OriginalCornerPath = TrasformGeo.ToLineSegment(ParseXaml(CStr(dtt.Rows(0)("OriginalCornerPath"))))
                ' ActualCornerPath is read after OriginalCornerPath from its own column, so the
                ' two can differ. If the first one fails, the second is never read.
                OT.ActualCornerPath = TrasformGeo.ToLineSegment(ParseXaml(CStr(dtt.Rows(0)("ActualCornerPath"))))
                Try
                    OT.Distances = Split(CStr(dtt.Rows(0)("Distances")), ";").ToList.ConvertAll(Of Double)(Function(i) Val(i.ToString.Replace(",", ".")))
                Catch ex As Exception
                    OT.Distances = New List(Of Double)
                End Try
                OT.PathGeo = listaPAthGeo
            ' Testo stores text rather than shape parameters. In place of P columns it reads font
            ' size, initial size, font name, the text itself and two integer settings.
            Case "Testo"
                Dim dtt As DataTable

                dtt = ds.Tables.Item("Template-" & dt.Rows(0)("PelID") & "-")
                Dim OT As New Testo
                Pel.ObjTemplate = OT

                OT.Width = Val(dtt.Rows(0)("width").ToString.Replace(",", "."))
                OT.Height = Val(dtt.Rows(0)("height").ToString.Replace(",", "."))
                OT.Position = ParseXaml(CType(dtt.Rows(0)("position"), String))
                ' DimensioneFont is assigned straight from the cell without Val or the comma
                ' replacement. Its conversion follows the normal VB rules for the property's type,
                ' not the comma-to-dot rule used for the other numbers.
                OT.DimensioneFont = dtt.Rows(0)("DimensioneFont")
                ' The font size is capped at 60 when loaded: a stored 72 becomes 60, and 48 stays
                ' 48. There is no lower bound, so 0 or a negative value passes through unchanged.
                If OT.DimensioneFont > 60 Then
                    OT.DimensioneFont = 60
                End If
                ' InitialHeight and InitialWidth use the comma-to-dot Val rule. Their columns are
                ' required, since these reads are not inside a Try.
                OT.InitialHeight = Val(dtt.Rows(0)("InitialHeight").ToString.Replace(",", "."))
                OT.InitialWidth = Val(dtt.Rows(0)("InitialWidth").ToString.Replace(",", "."))
                OT.NomeFont = CType(dtt.Rows(0)("NomeFont"), String)
                ' The text comes from a column named "Testo", like the template code, and is
                ' stored in fv. A DBNull in that column makes CType throw.
                OT.fv = CType(dtt.Rows(0)("Testo"), String)
                ' InternalMode and FontFamily are converted with CInt. FontFamily is read as an
                ' Integer, separate from the NomeFont string above.
                OT.InternalMode = CInt(dtt.Rows(0)("InternalMode"))
                OT.FontFamily = CInt(dtt.Rows(0)("FontFamily"))
                Try
                    OT.Distances = Split(CStr(dtt.Rows(0)("Distances")), ";").ToList.ConvertAll(Of Double)(Function(i) Val(i.ToString.Replace(",", ".")))
                Catch ex As Exception
                    OT.Distances = New List(Of Double)
                End Try
                OT.PathGeo = listaPAthGeo
            ' V000 reads the initial size like Testo, plus an optional LargeVG. It has no font or
            ' text fields.
            Case "V000"

                Dim dtt As DataTable

                dtt = ds.Tables.Item("Template-" & dt.Rows(0)("PelID") & "-")
                Dim OT As New V000
                Pel.ObjTemplate = OT

                OT.Width = Val(dtt.Rows(0)("width").ToString.Replace(",", "."))
                OT.Height = Val(dtt.Rows(0)("height").ToString.Replace(",", "."))
                OT.Position = ParseXaml(CType(dtt.Rows(0)("position"), String))
                ' These two reads are unguarded, unlike LargeVG below, so a V000 table must have
                ' both initial-size columns.
                OT.InitialHeight = Val(dtt.Rows(0)("InitialHeight").ToString.Replace(",", "."))
                OT.InitialWidth = Val(dtt.Rows(0)("InitialWidth").ToString.Replace(",", "."))
                Try
                    ' For V000, LargeVG is optional. The empty Catch swallows a missing column or
                    ' a value CBool cannot convert, and LargeVG keeps whatever a new V000 holds.
                    OT.LargeVG = CBool(dtt.Rows(0)("LargeVG"))
                Catch ex As Exception

                End Try
                Try
                    OT.Distances = Split(CStr(dtt.Rows(0)("Distances")), ";").ToList.ConvertAll(Of Double)(Function(i) Val(i.ToString.Replace(",", ".")))
                Catch ex As Exception
                    OT.Distances = New List(Of Double)
                End Try
                OT.PathGeo = listaPAthGeo
        End Select
    End Sub

    ''' <summary>
    ''' Walks every XAML node before parsing. Only value types, Freezables and x:Null are allowed,
    ''' and unresolved types are rejected. Anything else throws before XamlReader.Parse creates
    ''' objects. A caller that does not catch this stops its load on a rejected file.
    ''' </summary>
    Public Function ParseXaml(ByVal xaml As String) As Object
        ' The text is read twice: here by a node reader for the check, and then again from the
        ' original string by XamlReader.Parse at the end. The StringReader used for the check
        ' cannot be rewound.
        Using sr As New System.IO.StringReader(xaml)
            ' The WPF schema context makes the checker resolve element names to the same CLR types
            ' XamlReader.Parse would create, so the type tested here matches what would be built.
            Using xr As New System.Xaml.XamlXmlReader(sr, XamlReader.GetWpfSchemaContext())
                ' The loop visits every node in document order, so nested elements are checked as
                ' well as the root. A PathGeometry with PathFigure and LineSegment children
                ' passes, because each of those types derives from Freezable.
                While xr.Read()
                    ' Only StartObject nodes carry an element type; member, value and namespace
                    ' nodes need no test. Markup extensions written in attributes also arrive as
                    ' StartObject nodes, so they go through the same test as elements.
                    If xr.NodeType = System.Xaml.XamlNodeType.StartObject Then
                        Dim t As Type = Nothing
                        ' xr.Type can be Nothing. An element the schema context cannot resolve
                        ' gives a type with no CLR type behind it. Both cases leave t as Nothing,
                        ' which the next test rejects.
                        If xr.Type IsNot Nothing Then t = xr.Type.UnderlyingType
                        ' A node passes if its type is a value type such as Point or Double, a
                        ' Freezable such as a geometry, brush or transform, or NullExtension for
                        ' x:Null. A Button fails all three tests, and so does {Binding}, because
                        ' Binding is neither a value type nor a Freezable.
                        If t Is Nothing OrElse Not (t.IsValueType OrElse GetType(Freezable).IsAssignableFrom(t) OrElse t Is GetType(NullExtension)) Then
                            ' The scan stops at the first rejected node. This uses the same
                            ' XamlParseException type that XamlReader.Parse raises for its own
                            ' errors, but malformed XML can already fail inside the checking
                            ' reader with a different exception.
                            Throw New XamlParseException("Unsupported element type in design data.")
                        End If
                    End If
                End While
            End Using
        End Using
        ' Parse runs only after the whole node stream has passed. It returns the root object typed
        ' as Object. CaricaCase assigns that result to Position or hands it to
        ' TrasformGeo.ToLineSegment, and its real type is whatever the root element in the text
        ' describes.
        Return XamlReader.Parse(xaml)
    End Function

End Module
