' Applies the user's chosen colour theme to the main window. It picks one of five theme names from
' the global settings and replaces the application-level merged resource dictionaries with the
' matching XAML dictionary. It then pushes explicit brushes onto a fixed set of command buttons
' and canvas panels, because those controls get local values from this code rather than colours
' looked up from the dictionary. After the theme branch, the canvas brush is published through
' VariabiliGlobali so other code can reuse it, and the spacing combo's tooltip is refreshed from
' its selected item. CaricaTema reads VSettings.ColorTheme, so that setting must be assigned
' before the call.
Imports System.Printing.PrintQueue
Imports System.Windows
Imports System.Windows.Annotations
Imports System.Windows.Media

Partial Public Class MainWindow
    Inherits System.Windows.Window

#Region "GestioneTema"
#Region "Subroutine"

    ''' <summary>
    ''' Runs one Select Case on the upper-cased theme name. Every branch does the same three things
    ''' in the same order: clear the merged dictionaries, load the theme file, then assign brushes.
    ''' Only the file name and the colours differ. When the name matches none of GREEN, RED, WHITE,
    ''' BLUE or YELLOW, no branch runs, so the previous dictionaries and brushes stay. The two
    ''' statements after End Select still execute, so ColoreCanvas is refreshed from whatever
    ''' background CanvasPP already had. ColoreCanvas receives the Brush object itself, so it refers
    ''' to the same instance the canvas uses.
    ''' </summary>
    Private Sub CaricaTema()
        ' Declared once and reassigned inside each branch; it is read only within those branches,
        ' so it is never used while still Nothing.
        Dim uriStr As Uri
        ' ToUpper lets the setting be stored in any letter case: "Green" and "green" both reach
        ' the GREEN branch. If ColorTheme is Nothing, calling ToUpper throws a
        ' NullReferenceException before any dictionary or brush has changed.
        Select Case VariabiliGlobali.VSettings.ColorTheme.ToUpper
            ' GREEN uses a single colour for every element in the list, both button foregrounds
            ' and canvas backgrounds, so buttons and panels match.
            Case "GREEN"
                ' Clearing first leaves the new theme as the only merged dictionary at application
                ' level, so no resource key from the previously loaded theme can still be found.
                ' It also removes any other dictionary merged into Application.Current.Resources,
                ' not only an earlier theme file.
                Application.Current.Resources.MergedDictionaries.Clear()
                ' The path is relative, so the XAML file is located relative to the application
                ' rather than at a fixed location; RelativeOrAbsolute would equally accept an
                ' absolute URI string here.
                uriStr = New Uri("./DiscoveryGreen.Xaml", UriKind.RelativeOrAbsolute)
                Dim resourceDict As New ResourceDictionary
                ' Assigning Source is what loads the dictionary's content from the file. If
                ' loading fails, the exception arises at this point, after Clear has already run,
                ' so the application is left with no merged dictionaries.
                resourceDict.Source = uriStr

                ' Adding the dictionary to the application-wide collection makes its resources
                ' visible to every window. DynamicResource references re-resolve against it at
                ' once, while StaticResource references that were already resolved keep their
                ' earlier values.
                Application.Current.Resources.MergedDictionaries.Add(resourceDict)

                ' A local Foreground set from code outranks any value a style from the theme
                ' dictionary would supply, which is why these buttons are coloured here by hand.
                ' Each line builds its own SolidColorBrush from the Color that
                ' FunzioniGrafiche.Hex2RGB returns for the string, so the controls never share one
                ' brush object.
                cmdAllTemplate.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFB0C81D"))
                cmdText.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFB0C81D"))
                cmdSplitText.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFB0C81D"))
                cmdConvertV000.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFB0C81D"))
                cmdClipArt.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFB0C81D"))
                cmdArray.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFB0C81D"))
                cmdOutline.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFB0C81D"))
                cmdHFanOp.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFB0C81D"))
                cmdEllFanOp.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFB0C81D"))
                cmdEllFanOp.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFB0C81D"))
                cmdChangeTemplate.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFB0C81D"))

                ' The three zoom buttons take the same foreground as the command buttons above
                ' them.
                cmdZoomM.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFB0C81D"))
                cmdZoomP.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFB0C81D"))
                cmdZoom.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFB0C81D"))

                ' The C buttons are assigned from 4 down to 1; the order has no effect because
                ' each assignment is independent of the others.
                cmdC4.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFB0C81D"))
                cmdC3.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFB0C81D"))
                cmdC2.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFB0C81D"))
                cmdC1.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFB0C81D"))

                ' All nine L buttons, L1 to L9, get the same brush. A tenth button would need a
                ' line here and in each of the other four branches, since nothing loops over them.
                cmdL1.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFB0C81D"))
                cmdL2.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFB0C81D"))
                cmdL3.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFB0C81D"))
                cmdL4.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFB0C81D"))
                cmdL5.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFB0C81D"))
                cmdL6.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFB0C81D"))
                cmdL7.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFB0C81D"))
                cmdL8.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFB0C81D"))
                cmdL9.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFB0C81D"))

                ' This background is the value copied into VariabiliGlobali.ColoreCanvas after the
                ' Select, so the colour chosen here also becomes the shared canvas colour.
                CanvasPP.Background = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFB0C81D"))

                cmdLargeVGroove.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFB0C81D"))

                ' The ten panels canP1 to canP10 receive backgrounds rather than foregrounds;
                ' together with CanvasPP they are the only Background assignments in each branch.
                canP1.Background = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFB0C81D"))
                canP2.Background = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFB0C81D"))
                canP3.Background = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFB0C81D"))
                canP4.Background = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFB0C81D"))
                canP5.Background = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFB0C81D"))
                canP6.Background = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFB0C81D"))
                canP7.Background = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFB0C81D"))
                canP8.Background = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFB0C81D"))
                canP9.Background = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFB0C81D"))
                canP10.Background = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFB0C81D"))

                ' The Multi buttons, cmdDelCutIdx and cmdCutIndex close the list of controls that
                ' each branch touches. A control missing from one branch would keep the colour of
                ' the previously applied theme when the user switches to that branch.
                cmdDelCutIdx.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFB0C81D"))
                cmdChangeTemplateMulti.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFB0C81D"))
                cmdChangeDimensionMulti.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFB0C81D"))
                cmdChangeToolMulti.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFB0C81D"))
                cmdChangeLayerMulti.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFB0C81D"))
                cmdChangeCutPropertyMulti.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFB0C81D"))

                cmdCutIndex.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFB0C81D"))

            ' RED uses two colours. The first covers the command, zoom, C and L buttons. The
            ' second starts at CanvasPP and covers the canvas, the panels and the remaining
            ' buttons.
            Case "RED"
                Application.Current.Resources.MergedDictionaries.Clear()
                ' Same load sequence as GREEN, pointing at DiscoveryRed.Xaml; the file must sit
                ' where the relative URI resolves, or assigning Source below throws.
                uriStr = New Uri("./DiscoveryRed.Xaml", UriKind.RelativeOrAbsolute)
                Dim resourceDict As New ResourceDictionary
                resourceDict.Source = uriStr

                Application.Current.Resources.MergedDictionaries.Add(resourceDict)

                cmdAllTemplate.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFFF5E00"))
                cmdText.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFFF5E00"))
                cmdSplitText.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFFF5E00"))
                cmdConvertV000.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFFF5E00"))
                cmdClipArt.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFFF5E00"))
                cmdArray.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFFF5E00"))
                cmdOutline.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFFF5E00"))
                cmdHFanOp.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFFF5E00"))
                cmdEllFanOp.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFFF5E00"))
                cmdEllFanOp.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFFF5E00"))
                cmdChangeTemplate.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFFF5E00"))

                cmdZoomM.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFFF5E00"))
                cmdZoomP.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFFF5E00"))
                cmdZoom.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFFF5E00"))

                cmdC4.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFFF5E00"))
                cmdC3.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFFF5E00"))
                cmdC2.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFFF5E00"))
                cmdC1.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFFF5E00"))

                cmdL1.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFFF5E00"))
                cmdL2.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFFF5E00"))
                cmdL3.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFFF5E00"))
                cmdL4.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFFF5E00"))
                cmdL5.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFFF5E00"))
                cmdL6.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFFF5E00"))
                cmdL7.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFFF5E00"))
                cmdL8.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFFF5E00"))
                cmdL9.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFFF5E00"))

                ' Here the RED branch switches to its second colour, so the shared canvas colour
                ' stored after the Select differs from the button foreground in this theme.
                CanvasPP.Background = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFE29A84"))

                cmdLargeVGroove.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFE29A84"))

                canP1.Background = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFE29A84"))
                canP2.Background = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFE29A84"))
                canP3.Background = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFE29A84"))
                canP4.Background = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFE29A84"))
                canP5.Background = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFE29A84"))
                canP6.Background = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFE29A84"))
                canP7.Background = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFE29A84"))
                canP8.Background = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFE29A84"))
                canP9.Background = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFE29A84"))
                canP10.Background = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFE29A84"))

                ' The Multi buttons and the cut-index buttons follow the canvas colour in RED, not
                ' the button colour used higher up.
                cmdDelCutIdx.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFE29A84"))
                cmdChangeTemplateMulti.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFE29A84"))
                cmdChangeDimensionMulti.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFE29A84"))
                cmdChangeToolMulti.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFE29A84"))
                cmdChangeLayerMulti.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFE29A84"))
                cmdChangeCutPropertyMulti.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFE29A84"))

                cmdCutIndex.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFE29A84"))

            ' WHITE uses named Colors values for its button foregrounds instead of hex strings,
            ' and pairs white text with a Gainsboro canvas.
            Case "WHITE"
                Application.Current.Resources.MergedDictionaries.Clear()
                uriStr = New Uri("./DiscoveryWhite.Xaml", UriKind.RelativeOrAbsolute)
                Dim resourceDict As New ResourceDictionary
                resourceDict.Source = uriStr

                Application.Current.Resources.MergedDictionaries.Add(resourceDict)

                ' Colors.White is passed straight to the brush constructor without going through
                ' Hex2RGB.
                cmdAllTemplate.Foreground = New SolidColorBrush(Colors.White)
                cmdText.Foreground = New SolidColorBrush(Colors.White)
                cmdSplitText.Foreground = New SolidColorBrush(Colors.White)
                cmdConvertV000.Foreground = New SolidColorBrush(Colors.White)
                cmdClipArt.Foreground = New SolidColorBrush(Colors.White)
                cmdArray.Foreground = New SolidColorBrush(Colors.White)
                cmdOutline.Foreground = New SolidColorBrush(Colors.White)
                cmdHFanOp.Foreground = New SolidColorBrush(Colors.White)
                cmdEllFanOp.Foreground = New SolidColorBrush(Colors.White)
                cmdEllFanOp.Foreground = New SolidColorBrush(Colors.White)
                cmdChangeTemplate.Foreground = New SolidColorBrush(Colors.White)

                cmdZoomM.Foreground = New SolidColorBrush(Colors.White)
                cmdZoomP.Foreground = New SolidColorBrush(Colors.White)
                cmdZoom.Foreground = New SolidColorBrush(Colors.White)

                cmdC4.Foreground = New SolidColorBrush(Colors.White)
                cmdC3.Foreground = New SolidColorBrush(Colors.White)
                cmdC2.Foreground = New SolidColorBrush(Colors.White)
                cmdC1.Foreground = New SolidColorBrush(Colors.White)

                cmdL1.Foreground = New SolidColorBrush(Colors.White)
                cmdL2.Foreground = New SolidColorBrush(Colors.White)
                cmdL3.Foreground = New SolidColorBrush(Colors.White)
                cmdL4.Foreground = New SolidColorBrush(Colors.White)
                cmdL5.Foreground = New SolidColorBrush(Colors.White)
                cmdL6.Foreground = New SolidColorBrush(Colors.White)
                cmdL7.Foreground = New SolidColorBrush(Colors.White)
                cmdL8.Foreground = New SolidColorBrush(Colors.White)
                cmdL9.Foreground = New SolidColorBrush(Colors.White)

                ' CanvasPP and cmdLargeVGroove use Colors.Gainsboro directly. The panels and
                ' buttons below pass the text "Gainsboro" through Hex2RGB instead, so what they
                ' show is whatever Color Hex2RGB returns for that text.
                CanvasPP.Background = New SolidColorBrush(Colors.Gainsboro)

                cmdLargeVGroove.Foreground = New SolidColorBrush(Colors.Gainsboro)

                canP1.Background = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("Gainsboro"))
                canP2.Background = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("Gainsboro"))
                canP3.Background = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("Gainsboro"))
                canP4.Background = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("Gainsboro"))
                canP5.Background = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("Gainsboro"))
                canP6.Background = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("Gainsboro"))
                canP7.Background = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("Gainsboro"))
                canP8.Background = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("Gainsboro"))
                canP9.Background = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("Gainsboro"))
                canP10.Background = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("Gainsboro"))


                cmdDelCutIdx.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("Gainsboro"))
                cmdChangeTemplateMulti.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("Gainsboro"))
                cmdChangeDimensionMulti.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("Gainsboro"))
                cmdChangeToolMulti.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("Gainsboro"))
                cmdChangeLayerMulti.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("Gainsboro"))
                cmdChangeCutPropertyMulti.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("Gainsboro"))

                cmdCutIndex.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("Gainsboro"))

            ' BLUE, like GREEN and YELLOW, applies one colour to every element in the list.
            Case "BLUE"
                Application.Current.Resources.MergedDictionaries.Clear()
                ' The dictionary file name is the only resource difference between branches. A new
                ' theme needs its own Discovery XAML file plus a new Case that repeats the full
                ' set of brush assignments.
                uriStr = New Uri("./DiscoveryBlue.Xaml", UriKind.RelativeOrAbsolute)
                Dim resourceDict As New ResourceDictionary
                resourceDict.Source = uriStr

                Application.Current.Resources.MergedDictionaries.Add(resourceDict)

                cmdAllTemplate.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FF00ADFF"))
                cmdText.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FF00ADFF"))
                cmdSplitText.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FF00ADFF"))
                cmdConvertV000.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FF00ADFF"))
                cmdClipArt.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FF00ADFF"))
                cmdArray.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FF00ADFF"))
                cmdOutline.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FF00ADFF"))
                cmdHFanOp.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FF00ADFF"))
                cmdEllFanOp.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FF00ADFF"))
                cmdEllFanOp.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FF00ADFF"))
                cmdChangeTemplate.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FF00ADFF"))

                cmdZoomM.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FF00ADFF"))
                cmdZoomP.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FF00ADFF"))
                cmdZoom.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FF00ADFF"))

                cmdC4.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FF00ADFF"))
                cmdC3.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FF00ADFF"))
                cmdC2.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FF00ADFF"))
                cmdC1.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FF00ADFF"))

                cmdL1.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FF00ADFF"))
                cmdL2.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FF00ADFF"))
                cmdL3.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FF00ADFF"))
                cmdL4.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FF00ADFF"))
                cmdL5.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FF00ADFF"))
                cmdL6.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FF00ADFF"))
                cmdL7.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FF00ADFF"))
                cmdL8.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FF00ADFF"))
                cmdL9.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FF00ADFF"))

                ' In BLUE the canvas shares the button colour, so ColoreCanvas ends up with the
                ' same colour as the foregrounds.
                CanvasPP.Background = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FF00ADFF"))

                cmdLargeVGroove.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FF00ADFF"))

                canP1.Background = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FF00ADFF"))
                canP2.Background = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FF00ADFF"))
                canP3.Background = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FF00ADFF"))
                canP4.Background = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FF00ADFF"))
                canP5.Background = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FF00ADFF"))
                canP6.Background = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FF00ADFF"))
                canP7.Background = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FF00ADFF"))
                canP8.Background = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FF00ADFF"))
                canP9.Background = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FF00ADFF"))
                canP10.Background = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FF00ADFF"))

                cmdDelCutIdx.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FF00ADFF"))
                cmdChangeTemplateMulti.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FF00ADFF"))
                cmdChangeDimensionMulti.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FF00ADFF"))
                cmdChangeToolMulti.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FF00ADFF"))
                cmdChangeLayerMulti.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FF00ADFF"))
                cmdChangeCutPropertyMulti.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FF00ADFF"))

                cmdCutIndex.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FF00ADFF"))

            ' YELLOW follows the same single-colour pattern. It is the last recognised name; any
            ' other value falls through the Select with no changes to dictionaries or brushes.
            Case "YELLOW"
                Application.Current.Resources.MergedDictionaries.Clear()
                uriStr = New Uri("./DiscoveryYellow.Xaml", UriKind.RelativeOrAbsolute)
                Dim resourceDict As New ResourceDictionary
                resourceDict.Source = uriStr

                Application.Current.Resources.MergedDictionaries.Add(resourceDict)

                cmdAllTemplate.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFE0B509"))
                cmdText.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFE0B509"))
                cmdSplitText.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFE0B509"))
                cmdConvertV000.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFE0B509"))
                cmdClipArt.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFE0B509"))
                cmdArray.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFE0B509"))
                cmdOutline.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFE0B509"))
                cmdHFanOp.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFE0B509"))
                cmdEllFanOp.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFE0B509"))
                cmdEllFanOp.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFE0B509"))
                cmdChangeTemplate.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFE0B509"))

                cmdZoomM.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFE0B509"))
                cmdZoomP.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFE0B509"))
                cmdZoom.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFE0B509"))

                cmdC4.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFE0B509"))
                cmdC3.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFE0B509"))
                cmdC2.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFE0B509"))
                cmdC1.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFE0B509"))

                cmdL1.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFE0B509"))
                cmdL2.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFE0B509"))
                cmdL3.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFE0B509"))
                cmdL4.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFE0B509"))
                cmdL5.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFE0B509"))
                cmdL6.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFE0B509"))
                cmdL7.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFE0B509"))
                cmdL8.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFE0B509"))
                cmdL9.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFE0B509"))

                CanvasPP.Background = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFE0B509"))

                cmdLargeVGroove.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFE0B509"))

                ' The panel backgrounds match the canvas and button colour in this branch as well.
                canP1.Background = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFE0B509"))
                canP2.Background = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFE0B509"))
                canP3.Background = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFE0B509"))
                canP4.Background = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFE0B509"))
                canP5.Background = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFE0B509"))
                canP6.Background = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFE0B509"))
                canP7.Background = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFE0B509"))
                canP8.Background = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFE0B509"))
                canP9.Background = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFE0B509"))
                canP10.Background = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFE0B509"))

                cmdDelCutIdx.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFE0B509"))
                cmdChangeTemplateMulti.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFE0B509"))
                cmdChangeDimensionMulti.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFE0B509"))
                cmdChangeToolMulti.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFE0B509"))
                cmdChangeLayerMulti.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFE0B509"))
                cmdChangeCutPropertyMulti.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFE0B509"))

                ' cmdCutIndex is the final control in each branch. After it the Select ends, and
                ' the canvas brush and spacing tooltip are updated for every theme. The tooltip
                ' step reads SelectedItem.tooltip by late binding, so the member is resolved at
                ' run time. The selected item must expose a member named tooltip, and the call
                ' throws if nothing is selected in cboSpacingMode, because SelectedItem is then
                ' Nothing.
                cmdCutIndex.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFE0B509"))

        End Select
        ' specifica colore canvas
        VariabiliGlobali.ColoreCanvas = CanvasPP.Background
        'specifica Tooltip
        cboSpacingMode.ToolTip = cboSpacingMode.SelectedItem.tooltip

    End Sub


#End Region
#Region "Commands"


#End Region

#End Region

End Class
