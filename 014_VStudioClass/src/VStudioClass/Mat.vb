' Keeps a catalogue of materials in an XML file whose records are Mats elements, and maps each
' record to a Mat object and back. Both loaders first run AggiornaStruttura, which adds any
' missing feeder, blade and favourite child elements with defaults and rewrites the file, so the
' queries that follow can read those elements without null checks. Reading uses LINQ to XML with
' Val and CBool, while writing uses Str for numbers, so decimals use a period whatever the
' culture. SaveMat edits the first record with a matching MatCode in place, and InsertNewMat
' appends a record through XmlDocument without checking for an existing code.
Imports System.Xml.Linq

Namespace VStudioClass
''' <summary>
''' One material record, with the same fields as the child elements of a Mats node, plus a thickness
''' value derived in the Thickness setter.
''' </summary>
Public Class Mat

    Private _MatCode, _Brand, _Description As String
    ''' <summary>
    ''' _ThicknessUM is never read from the file; it is recomputed by Utility.ConvertUM each time
    ''' Thickness is set.
    ''' </summary>
    Private _Thickness, _ThicknessUM As Double
    Private _Color As String
    Private _Note As String
    Private _HeadPressure As Double
    Private _BladeTimingDelay As Double
    Private _FirstPassPercent As Double
    Private _BladeCode As String
    ''' <summary>
    ''' These initial values are what a Mat built in code gets, as the ghost material is: FeederTilt
    ''' True, FeederSeparator and Preferite False, numbers 0 and strings Nothing.
    ''' </summary>
    Private _FeederTilt As Boolean = True
    Private _FeederSeparator As Boolean = False
    Private _FeederQuotaCarico As Integer
    Private _FeederTempoInversione As Integer
    Private _FeederInerzia As Integer
    Private _FeederTempoDiscesa As Integer
    Private _FeederOffsetSfoglia As Integer
    Private _Preferite As Boolean = False

    Public Property BladeCode() As String
        Get
            Return _BladeCode
        End Get
        Set(ByVal value As String)
            _BladeCode = value
        End Set
    End Property

    Public Property FeederTilt() As Boolean
        Get
            Return _FeederTilt
        End Get
        Set(ByVal value As Boolean)
            _FeederTilt = value
        End Set
    End Property
    Public Property FeederSeparator() As Boolean
        Get
            Return _FeederSeparator
        End Get
        Set(ByVal value As Boolean)
            _FeederSeparator = value
        End Set
    End Property
    Public Property FeederQuotaCarico() As Integer
        Get
            Return _FeederQuotaCarico
        End Get
        Set(ByVal value As Integer)
            _FeederQuotaCarico = value
        End Set
    End Property
    Public Property FeederTempoInversione() As Integer
        Get
            Return _FeederTempoInversione
        End Get
        Set(ByVal value As Integer)
            _FeederTempoInversione = value
        End Set
    End Property
    Public Property FeederInerzia() As Integer
        Get
            Return _FeederInerzia
        End Get
        Set(ByVal value As Integer)
            _FeederInerzia = value
        End Set
    End Property
    Public Property FeederTempoDiscesa() As Integer
        Get
            Return _FeederTempoDiscesa
        End Get
        Set(ByVal value As Integer)
            _FeederTempoDiscesa = value
        End Set
    End Property
    Public Property FeederOffsetSfoglia() As Integer
        Get
            Return _FeederOffsetSfoglia
        End Get
        Set(ByVal value As Integer)
            _FeederOffsetSfoglia = value
        End Set
    End Property
    Public Property Preferite() As Boolean
        Get
            Return _Preferite
        End Get
        Set(ByVal value As Boolean)
            _Preferite = value
        End Set
    End Property

    ''' <summary>
    ''' Returns every record, or only those whose Preferite element reads as True when Preferites is
    ''' set. The full list also gets a GHOST_MATERIAL entry if the file has none. Any error is shown
    ''' in a message box, and the function then ends without a Return, so it gives Nothing; callers
    ''' must allow for that.
    ''' </summary>
    Public Shared Function LoadFromFile(ByVal filename As String, Optional ByVal Preferites As Boolean = False) As List(Of Mat)
        Try
            ' Runs before the query because the projection calls .Value on BladeCode, the feeder
            ' elements and Preferite; on older files these would be missing and throw.
            AggiornaStruttura(filename)

            Dim res As New List(Of Mat)

            ' The file is loaded a second time here, so the query sees what AggiornaStruttura
            ' saved.
            Dim xml As XDocument = XDocument.Load(filename)
            ' With Option Strict off, the Where clause converts the Preferite text to Boolean, so
            ' "true" and "True" both pass. Text that cannot be converted throws, and the Catch
            ' reports it.
            If Preferites Then
                ' Val returns 0 for empty or non-numeric text. Integer properties receive its
                ' Double through an implicit conversion that rounds half to even, so "2.5" gives 2
                ' and "3.5" gives 4. Thickness is assigned last in the initializer, and its setter
                ' computes ThicknessUM from it. MatCode, Brand, Description, Color, Note,
                ' Thickness, HeadPressure, BladeTimingDelay and FirstPassPercent are not added by
                ' AggiornaStruttura, so if one is missing .Value throws and the Catch handles it.
                res = (From mats In xml.Descendants("Mats") _
                    Where mats.Element("Preferite").Value _
                    Select New Mat With {.MatCode = mats.Element("MatCode").Value, _
                                         .Brand = mats.Element("Brand").Value, _
                                         .Description = mats.Element("Description").Value, _
                                         .Color = mats.Element("Color").Value, _
                                         .Note = mats.Element("Note").Value, _
                                         .HeadPressure = Val(mats.Element("HeadPressure").Value), _
                                         .BladeTimingDelay = Val(mats.Element("BladeTimingDelay").Value), _
                                        .FirstPassPercent = Val(mats.Element("FirstPassPercent").Value), _
                                        .BladeCode = mats.Element("BladeCode").Value, _
                                        .FeederTilt = CBool(mats.Element("FeederTilt").Value), _
                                        .FeederSeparator = CBool(mats.Element("FeederSeparator").Value), _
                                        .FeederInerzia = Val(mats.Element("FeederInerzia").Value), _
                                        .FeederOffsetSfoglia = Val(mats.Element("FeederOffsetSfoglia").Value), _
                                        .FeederQuotaCarico = Val(mats.Element("FeederQuotaCarico").Value), _
                                        .FeederTempoDiscesa = Val(mats.Element("FeederTempoDiscesa").Value), _
                                        .FeederTempoInversione = Val(mats.Element("FeederTempoInversione").Value), _
                                        .Preferite = CBool(mats.Element("Preferite").Value), _
                                         .Thickness = Val(mats.Element("Thickness").Value)}).ToList()
            Else
                ' The same projection with no filter; any change to the mapping must be made in
                ' both branches and in the single-record loader.
                res = (From mats In xml.Descendants("Mats") _
                   Select New Mat With {.MatCode = mats.Element("MatCode").Value, _
                                        .Brand = mats.Element("Brand").Value, _
                                        .Description = mats.Element("Description").Value, _
                                        .Color = mats.Element("Color").Value, _
                                        .Note = mats.Element("Note").Value, _
                                        .HeadPressure = Val(mats.Element("HeadPressure").Value), _
                                        .BladeTimingDelay = Val(mats.Element("BladeTimingDelay").Value), _
                                        .FirstPassPercent = Val(mats.Element("FirstPassPercent").Value), _
                                        .BladeCode = mats.Element("BladeCode").Value, _
                                        .FeederTilt = CBool(mats.Element("FeederTilt").Value), _
                                        .FeederSeparator = CBool(mats.Element("FeederSeparator").Value), _
                                        .FeederInerzia = Val(mats.Element("FeederInerzia").Value), _
                                        .FeederOffsetSfoglia = Val(mats.Element("FeederOffsetSfoglia").Value), _
                                        .FeederQuotaCarico = Val(mats.Element("FeederQuotaCarico").Value), _
                                        .FeederTempoDiscesa = Val(mats.Element("FeederTempoDiscesa").Value), _
                                        .FeederTempoInversione = Val(mats.Element("FeederTempoInversione").Value), _
                                        .Preferite = CBool(mats.Element("Preferite").Value), _
                                        .Thickness = Val(mats.Element("Thickness").Value)}).ToList()
            End If

            Dim trovato As Boolean = False

            ' The match ignores case, so a stored "ghost_material" also counts and prevents a
            ' second entry.
            For Each tmpM As Mat In res
                If tmpM.MatCode.ToUpper = "GHOST_MATERIAL" Then
                    trovato = True
                    Exit For
                End If
            Next
            ' The ghost entry only goes into the returned list and is never saved to the file. A
            ' favourites-only list contains it only if the file itself holds such a record.
            If trovato = False And Preferites = False Then
                Dim m As New Mat
                m.MatCode = "GHOST_MATERIAL"
                m.Description = "Ghost material for MDF protection milling"
                ' Going through the Thickness setter, this also sets ThicknessUM for the ghost
                ' entry.
                m.Thickness = 1
                res.Add(m)
            End If

            Return res

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the first record whose MatCode equals the argument, or Nothing when none matches or
    ''' when an error is shown in the message box.
    ''' </summary>
    Public Shared Function LoadFromFile(ByVal filename As String, ByVal MatCode As String) As Mat
        Try
            AggiornaStruttura(filename)

            Dim m As Mat = Nothing

            Dim xml As XDocument = XDocument.Load(filename)

            Dim res As New List(Of Mat)

            ' CStr on the XElement gives Nothing for a record without a MatCode element, so such
            ' records simply fail to match rather than throw. The comparison is on the full text,
            ' with no trimming.
            res = (From mats In xml.Descendants("Mats") _
                Where CStr(mats.Element("MatCode")) = MatCode _
                   Select New Mat With {.MatCode = mats.Element("MatCode").Value, _
                                        .Brand = mats.Element("Brand").Value, _
                                        .Description = mats.Element("Description").Value, _
                                        .Color = mats.Element("Color").Value, _
                                        .Note = mats.Element("Note").Value, _
                                        .HeadPressure = Val(mats.Element("HeadPressure").Value), _
                                        .BladeTimingDelay = Val(mats.Element("BladeTimingDelay").Value), _
                                        .FirstPassPercent = Val(mats.Element("FirstPassPercent").Value), _
                                        .BladeCode = mats.Element("BladeCode").Value, _
                                        .FeederTilt = CBool(mats.Element("FeederTilt").Value), _
                                        .FeederSeparator = CBool(mats.Element("FeederSeparator").Value), _
                                        .FeederInerzia = Val(mats.Element("FeederInerzia").Value), _
                                        .FeederOffsetSfoglia = Val(mats.Element("FeederOffsetSfoglia").Value), _
                                        .FeederQuotaCarico = Val(mats.Element("FeederQuotaCarico").Value), _
                                        .FeederTempoDiscesa = Val(mats.Element("FeederTempoDiscesa").Value), _
                                        .FeederTempoInversione = Val(mats.Element("FeederTempoInversione").Value), _
                                        .Preferite = CBool(mats.Element("Preferite").Value), _
                                        .Thickness = Val(mats.Element("Thickness").Value)}).ToList()

            ' When codes are duplicated, the first match in document order wins, the same record
            ' that SaveMat would update.
            If res.Count > 0 Then
                m = res(0)
            Else
                m = Nothing
            End If

            Return m
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function

    Public Property MatCode() As String
        Get
            Return _MatCode
        End Get
        Set(ByVal value As String)
            _MatCode = value
        End Set
    End Property
    Public Property Brand() As String
        Get
            Return _Brand
        End Get
        Set(ByVal value As String)
            _Brand = value
        End Set
    End Property
    Public Property Description() As String
        Get
            Return _Description
        End Get
        Set(ByVal value As String)
            _Description = value
        End Set
    End Property
    Public Property Color() As String
        Get
            Return _Color
        End Get
        Set(ByVal value As String)
            _Color = value
        End Set
    End Property
    Public Property Note() As String
        Get
            Return _Note
        End Get
        Set(ByVal value As String)
            _Note = value
        End Set
    End Property
    ''' <summary>
    ''' Setting Thickness always overwrites ThicknessUM, so a value set earlier through ThicknessUM
    ''' is lost.
    ''' </summary>
    Public Property Thickness() As Double
        Get
            Return _Thickness
        End Get
        Set(ByVal value As Double)
            _Thickness = value
            _ThicknessUM = Utility.ConvertUM("mm", value)
        End Set
    End Property
    ''' <summary>
    ''' Stores the value unchanged, with no conversion back to Thickness; the two stay in step only
    ''' when Thickness is the last one set.
    ''' </summary>
    Public Property ThicknessUM() As Double
        Get
            Return _ThicknessUM
        End Get
        Set(ByVal value As Double)
            _ThicknessUM = value
        End Set
    End Property
    Public Property HeadPressure() As Double
        Get
            Return _HeadPressure
        End Get
        Set(ByVal value As Double)
            _HeadPressure = value
        End Set
    End Property
    Public Property BladeTimingDelay() As Double
        Get
            Return _BladeTimingDelay
        End Get
        Set(ByVal value As Double)
            _BladeTimingDelay = value
        End Set
    End Property
    Public Property FirstPassPercent() As Double
        Get
            Return _FirstPassPercent
        End Get
        Set(ByVal value As Double)
            _FirstPassPercent = value
        End Set
    End Property


    ''' <summary>
    ''' Upgrades the file in place. For each of nine element names, it walks every Mats record and
    ''' adds the child with a default value where it is missing. The file is written once, at the
    ''' end, and only if something was added.
    ''' </summary>
    Private Shared Sub AggiornaStruttura(ByVal filename As String)
        Try
            Dim ScrivereFile As Boolean = False
            Dim xml As XDocument = XDocument.Load(filename)

            ' Each block scans every record's children for one name; a record that already has the
            ' element is left untouched, whatever its value.
            For Each x As XElement In xml.Descendants("Mats")
                Dim trovato As Boolean = False
                For Each y As XElement In x.Elements
                    Select Case y.Name.ToString
                        Case "BladeCode"
                            trovato = True
                    End Select
                Next
                If Not trovato Then
                    ScrivereFile = True
                    ' SetElementValue appends the new child at the end of the record, and element
                    ' order does not matter because every reader looks children up by name.
                    x.SetElementValue("BladeCode", "")
                Else
                    trovato = False
                End If
            Next

            For Each x As XElement In xml.Descendants("Mats")
                Dim trovato As Boolean = False
                For Each y As XElement In x.Elements
                    Select Case y.Name.ToString
                        Case "FeederTilt"
                            trovato = True
                    End Select
                Next
                If Not trovato Then
                    ScrivereFile = True
                    ' LINQ to XML writes Boolean defaults as "true" or "false", which CBool reads
                    ' back in the loaders.
                    x.SetElementValue("FeederTilt", True)
                Else
                    trovato = False
                End If
            Next

            For Each x As XElement In xml.Descendants("Mats")
                Dim trovato As Boolean = False
                For Each y As XElement In x.Elements
                    Select Case y.Name.ToString
                        Case "FeederSeparator"
                            trovato = True
                    End Select
                Next
                If Not trovato Then
                    ScrivereFile = True
                    x.SetElementValue("FeederSeparator", False)
                Else
                    trovato = False
                End If
            Next

            For Each x As XElement In xml.Descendants("Mats")
                Dim trovato As Boolean = False
                For Each y As XElement In x.Elements
                    Select Case y.Name.ToString
                        Case "FeederQuotaCarico"
                            trovato = True
                    End Select
                Next
                If Not trovato Then
                    ScrivereFile = True
                    ' The numeric defaults are 0, which Val reads back as 0 for each of the feeder
                    ' integers.
                    x.SetElementValue("FeederQuotaCarico", 0)
                Else
                    trovato = False
                End If
            Next
            For Each x As XElement In xml.Descendants("Mats")
                Dim trovato As Boolean = False
                For Each y As XElement In x.Elements
                    Select Case y.Name.ToString
                        Case "FeederTempoInversione"
                            trovato = True
                    End Select
                Next
                If Not trovato Then
                    ScrivereFile = True
                    x.SetElementValue("FeederTempoInversione", 0)
                Else
                    trovato = False
                End If
            Next

            For Each x As XElement In xml.Descendants("Mats")
                Dim trovato As Boolean = False
                For Each y As XElement In x.Elements
                    Select Case y.Name.ToString
                        Case "FeederInerzia"
                            trovato = True
                    End Select
                Next
                If Not trovato Then
                    ScrivereFile = True
                    x.SetElementValue("FeederInerzia", 0)
                Else
                    trovato = False
                End If
            Next
            For Each x As XElement In xml.Descendants("Mats")
                Dim trovato As Boolean = False
                For Each y As XElement In x.Elements
                    Select Case y.Name.ToString
                        Case "FeederTempoDiscesa"
                            trovato = True
                    End Select
                Next
                If Not trovato Then
                    ScrivereFile = True
                    x.SetElementValue("FeederTempoDiscesa", 0)
                Else
                    trovato = False
                End If
            Next


            For Each x As XElement In xml.Descendants("Mats")
                Dim trovato As Boolean = False
                For Each y As XElement In x.Elements
                    Select Case y.Name.ToString
                        Case "FeederOffsetSfoglia"
                            trovato = True
                    End Select
                Next
                If Not trovato Then
                    ScrivereFile = True
                    x.SetElementValue("FeederOffsetSfoglia", 0)
                Else
                    trovato = False
                End If
            Next

            For Each x As XElement In xml.Descendants("Mats")
                Dim trovato As Boolean = False
                For Each y As XElement In x.Elements
                    Select Case y.Name.ToString
                        Case "Preferite"
                            trovato = True
                    End Select
                Next
                If Not trovato Then
                    ScrivereFile = True
                    ' Records upgraded here become favourites by default, unlike a new Mat object,
                    ' whose Preferite starts as False.
                    x.SetElementValue("Preferite", True)
                Else
                    trovato = False
                End If
            Next

            ' When every record is already complete, the file is not rewritten.
            If ScrivereFile Then
                xml.Save(filename)
            End If

        Catch ex As Exception
            ' The message box is the only sign of failure; the calling loader still goes on to
            ' load the file itself.
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Updates the first Mats whose MatCode matches. MatCode serves as the key and can't be changed
    ''' here. If nothing matches, nothing is written and no error is raised. There is no Try, so
    ''' load, missing-element and save errors reach the caller. Every element written must exist,
    ''' which the load methods ensure for BladeCode, the feeder fields and Preferite.
    ''' </summary>
    Public Shared Sub SaveMat(ByVal filename As String, ByRef m As Mat)
        Dim xml As XDocument = XDocument.Load(filename)

        ' Declared as Object, so Element and SetValue are resolved late, at run time.
        For Each x As Object In xml.Descendants("Mats")
            If x.Element("MatCode").Value = m.MatCode Then

                x.Element("Description").SetValue(m.Description)
                x.Element("Brand").SetValue(m.Brand)
                x.Element("Color").SetValue(m.Color)
                x.Element("Note").SetValue(m.Note)
                x.Element("BladeCode").SetValue(m.BladeCode)
                ' Str always uses a period and puts a leading space before non-negative numbers,
                ' so 12.5 is stored as " 12.5"; Val skips the space when reading back.
                x.Element("Thickness").SetValue(Str(m.Thickness))
                x.Element("HeadPressure").SetValue(Str(m.HeadPressure))
                x.Element("BladeTimingDelay").SetValue(Str(m.BladeTimingDelay))
                x.Element("FirstPassPercent").SetValue(Str(m.FirstPassPercent))
                ' Booleans go through LINQ to XML and are stored as "true" or "false".
                x.Element("FeederTilt").SetValue(m.FeederTilt)
                x.Element("FeederSeparator").SetValue(m.FeederSeparator)
                x.Element("FeederQuotaCarico").SetValue(Str(m.FeederQuotaCarico))
                x.Element("FeederTempoInversione").SetValue(Str(m.FeederTempoInversione))
                x.Element("FeederInerzia").SetValue(Str(m.FeederInerzia))
                x.Element("FeederTempoDiscesa").SetValue(Str(m.FeederTempoDiscesa))
                x.Element("FeederOffsetSfoglia").SetValue(Str(m.FeederOffsetSfoglia))
                x.Element("Preferite").SetValue(m.Preferite)

                ' Saving and leaving after the first match writes the file once and leaves any
                ' later duplicate code unchanged.
                xml.Save(filename)
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Builds a new Mats element from every field of m and appends it to the root. Unlike SaveMat,
    ''' it writes no ThicknessUM and does not check for an existing MatCode, so a duplicate code is
    ''' appended and the lookups by code keep finding the earlier record. Errors are not caught and
    ''' reach the caller.
    ''' </summary>
    Public Shared Sub InsertNewMat(ByVal filename As String, ByRef m As Mat)

        Dim xml As New Xml.XmlDocument
        ' With no resolver, Load fetches no external DTDs or entities referenced by the file.
        xml.XmlResolver = Nothing
        xml.Load(filename)
        Dim e1 As Xml.XmlElement = xml.CreateElement("Mats")

        Dim tmp As Xml.XmlElement = xml.CreateElement("MatCode")
        tmp.InnerText = m.MatCode
        e1.AppendChild(tmp)

        tmp = xml.CreateElement("Brand")
        tmp.InnerText = m.Brand
        e1.AppendChild(tmp)

        tmp = xml.CreateElement("Description")
        tmp.InnerText = m.Description
        e1.AppendChild(tmp)

        tmp = xml.CreateElement("Thickness")
        tmp.InnerText = Str(m.Thickness)
        e1.AppendChild(tmp)

        tmp = xml.CreateElement("Color")
        tmp.InnerText = m.Color
        e1.AppendChild(tmp)

        tmp = xml.CreateElement("Note")
        tmp.InnerText = m.Note
        e1.AppendChild(tmp)

        tmp = xml.CreateElement("HeadPressure")
        tmp.InnerText = Str(m.HeadPressure)
        e1.AppendChild(tmp)

        tmp = xml.CreateElement("BladeTimingDelay")
        tmp.InnerText = Str(m.BladeTimingDelay)
        e1.AppendChild(tmp)

        tmp = xml.CreateElement("FirstPassPercent")
        tmp.InnerText = Str(m.FirstPassPercent)
        e1.AppendChild(tmp)

        tmp = xml.CreateElement("BladeCode")
        tmp.InnerText = m.BladeCode
        e1.AppendChild(tmp)

        tmp = xml.CreateElement("FeederTilt")
        ' The implicit Boolean to String conversion writes "True" or "False", capitalised unlike
        ' the values SaveMat writes; CBool accepts both.
        tmp.InnerText = m.FeederTilt
        e1.AppendChild(tmp)

        tmp = xml.CreateElement("FeederSeparator")
        tmp.InnerText = m.FeederSeparator
        e1.AppendChild(tmp)

        tmp = xml.CreateElement("FeederQuotaCarico")
        ' The feeder integers are converted implicitly, so they are stored without the leading
        ' space that Str adds to the other numbers.
        tmp.InnerText = m.FeederQuotaCarico
        e1.AppendChild(tmp)

        tmp = xml.CreateElement("FeederInerzia")
        tmp.InnerText = m.FeederInerzia
        e1.AppendChild(tmp)

        tmp = xml.CreateElement("FeederTempoInversione")
        tmp.InnerText = m.FeederTempoInversione
        e1.AppendChild(tmp)

        tmp = xml.CreateElement("FeederTempoDiscesa")
        tmp.InnerText = m.FeederTempoDiscesa
        e1.AppendChild(tmp)

        tmp = xml.CreateElement("FeederOffsetSfoglia")
        tmp.InnerText = m.FeederOffsetSfoglia
        e1.AppendChild(tmp)

        tmp = xml.CreateElement("Preferite")
        tmp.InnerText = m.Preferite.ToString
        e1.AppendChild(tmp)


        ' The new record goes after the root's last child. If the root is empty, LastChild is
        ' Nothing and InsertAfter places the record at the start instead.
        xml.DocumentElement.InsertAfter(e1, xml.DocumentElement.LastChild)
        xml.Save(filename)

    End Sub

End Class
End Namespace
