Imports VB = Microsoft.VisualBasic
Imports System
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Printing
Imports VStudioClass
Imports System.ServiceModel
Imports System.Windows.Xps.Packaging
Imports Ionic.Utils.Zip
Imports dorvoNix

Partial Public Class frmDiagnostic
    Inherits Window

#Region "Updating Statistic"

    ''' <summary>
    ''' Fills the diagnostic labels from lstCounter in three groups: TC labels hold the sum of every
    ''' record, TS labels hold the sum of records inside the dtpFrom to dtpTo range, and TP labels
    ''' hold the TC total minus the matching value in ResetCounterValues. The grids are also pointed
    ''' at either the full list or the filtered list.
    ''' </summary>
    Private Sub UpdateStatistic()
        ' Holds the in-range records for the grids. It is created only after the empty-list check,
        ' and it is a new list on each call, so nothing filtered in an earlier call carries over.
        Dim ReportCounter As List(Of UsageCounter)
        ' Only the caption copying below is inside this Try. The zeroing, the loop and the grid
        ' updates that follow run outside any handler, so an error in them leaves the method and
        ' goes to the caller.
        Try
            'Total
            lblYV1T.Content = lblDescr26.Content
            ' Each caption takes the description label 25 positions further along: lblYV1T takes
            ' lblDescr26, lblYV2T takes lblDescr27, and so on up to lblYV16T, which takes
            ' lblDescr41. This method sets captions only for YV1 to YV16.
            lblYV2T.Content = lblDescr27.Content
            lblYV3T.Content = lblDescr28.Content
            lblYV4T.Content = lblDescr29.Content
            lblYV5T.Content = lblDescr30.Content
            lblYV6T.Content = lblDescr31.Content
            lblYV7T.Content = lblDescr32.Content
            lblYV8T.Content = lblDescr33.Content
            lblYV9T.Content = lblDescr34.Content
            lblYV10T.Content = lblDescr35.Content
            lblYV11T.Content = lblDescr36.Content
            lblYV12T.Content = lblDescr37.Content
            lblYV13T.Content = lblDescr38.Content
            lblYV14T.Content = lblDescr39.Content
            lblYV15T.Content = lblDescr40.Content
            lblYV16T.Content = lblDescr41.Content
        Catch ex As Exception
            ' The message is E1 joined directly to the exception text. If one caption line fails,
            ' the copying stops there, so the captions after it keep their previous content. The
            ' method then carries on, so a caption failure never stops the totals from being
            ' rebuilt.
            MsgBox("E1" & ex.Message())
        End Try
        ' Every value label is zeroed before the loop because the loop adds into each label's
        ' Content directly. Without this, each call would add onto the previous totals. These are
        ' also the values left on screen when the list is empty or a later step fails.
        lblDoneTC.Content = 0
        ' Each measure has a TC, a TP and a TS label, and all three are reset together here. The
        ' TP label is reset too, even though it is later overwritten by a subtraction rather than
        ' added to.
        lblDoneTP.Content = 0
        lblDoneTS.Content = 0
        ' These are set to the Integer 0. Content is typed as Object, so the += in the loop is
        ' resolved at run time, and each sum takes the wider type of the current Content and the
        ' record value. For example, 0 plus a Double CuttingTime of 1.5 gives the Double 1.5.
        lblTimeTC.Content = 0
        lblTimeTP.Content = 0
        lblTimeTS.Content = 0
        ' The XY measure has two label sets. The plain one is fed from XYSpaceH1 and the H2 one
        ' from XYSpaceH2, and the two are kept apart in every step below.
        lblXYTC.Content = 0
        lblXYTP.Content = 0
        lblXYTS.Content = 0
        lblXYTCH2.Content = 0
        lblXYTPH2.Content = 0
        lblXYTSH2.Content = 0
        ' The X, Y, Z, W, V, U and C labels are each paired with the record property of the same
        ' letter followed by G0Space, in the sums and in the subtraction alike.
        lblXTC.Content = 0
        lblXTP.Content = 0
        lblXTS.Content = 0
        lblYTC.Content = 0
        lblYTP.Content = 0
        lblYTS.Content = 0
        lblZTC.Content = 0
        lblZTP.Content = 0
        lblZTS.Content = 0
        lblWTC.Content = 0
        lblWTP.Content = 0
        lblWTS.Content = 0
        lblVTC.Content = 0
        lblVTP.Content = 0
        lblVTS.Content = 0
        lblUTC.Content = 0
        lblUTP.Content = 0
        lblUTS.Content = 0
        lblCTC.Content = 0
        lblCTP.Content = 0
        lblCTS.Content = 0
        ' YV1 to YV32 each get the same three labels, so this block resets 96 labels under the
        ' same rule as the labels above.
        lblYV1TC.Content = 0
        lblYV1TP.Content = 0
        lblYV1TS.Content = 0
        lblYV2TC.Content = 0
        lblYV2TP.Content = 0
        lblYV2TS.Content = 0
        lblYV3TC.Content = 0
        lblYV3TP.Content = 0
        lblYV3TS.Content = 0
        lblYV4TC.Content = 0
        lblYV4TP.Content = 0
        lblYV4TS.Content = 0
        lblYV5TC.Content = 0
        lblYV5TP.Content = 0
        lblYV5TS.Content = 0
        lblYV6TC.Content = 0
        lblYV6TP.Content = 0
        lblYV6TS.Content = 0
        lblYV7TC.Content = 0
        lblYV7TP.Content = 0
        lblYV7TS.Content = 0
        lblYV8TC.Content = 0
        lblYV8TP.Content = 0
        lblYV8TS.Content = 0
        lblYV9TC.Content = 0
        lblYV9TP.Content = 0
        lblYV9TS.Content = 0
        lblYV10TC.Content = 0
        lblYV10TP.Content = 0
        lblYV10TS.Content = 0
        lblYV11TC.Content = 0
        lblYV11TP.Content = 0
        lblYV11TS.Content = 0
        lblYV12TC.Content = 0
        lblYV12TP.Content = 0
        lblYV12TS.Content = 0
        lblYV13TC.Content = 0
        lblYV13TP.Content = 0
        lblYV13TS.Content = 0
        lblYV14TC.Content = 0
        lblYV14TP.Content = 0
        lblYV14TS.Content = 0
        lblYV15TC.Content = 0
        lblYV15TP.Content = 0
        lblYV15TS.Content = 0
        lblYV16TC.Content = 0
        lblYV16TP.Content = 0
        lblYV16TS.Content = 0
        lblYV17TC.Content = 0
        lblYV17TP.Content = 0
        lblYV17TS.Content = 0
        lblYV18TC.Content = 0
        lblYV18TP.Content = 0
        lblYV18TS.Content = 0
        lblYV19TC.Content = 0
        lblYV19TP.Content = 0
        lblYV19TS.Content = 0
        lblYV20TC.Content = 0
        lblYV20TP.Content = 0
        lblYV20TS.Content = 0
        lblYV21TC.Content = 0
        lblYV21TP.Content = 0
        lblYV21TS.Content = 0
        lblYV22TC.Content = 0
        lblYV22TP.Content = 0
        lblYV22TS.Content = 0
        lblYV23TC.Content = 0
        lblYV23TP.Content = 0
        lblYV23TS.Content = 0
        lblYV24TC.Content = 0
        lblYV24TP.Content = 0
        lblYV24TS.Content = 0
        lblYV25TC.Content = 0
        lblYV25TP.Content = 0
        lblYV25TS.Content = 0
        lblYV26TC.Content = 0
        lblYV26TP.Content = 0
        lblYV26TS.Content = 0
        lblYV27TC.Content = 0
        lblYV27TP.Content = 0
        lblYV27TS.Content = 0
        lblYV28TC.Content = 0
        lblYV28TP.Content = 0
        lblYV28TS.Content = 0
        lblYV29TC.Content = 0
        lblYV29TP.Content = 0
        lblYV29TS.Content = 0
        lblYV30TC.Content = 0
        lblYV30TP.Content = 0
        lblYV30TS.Content = 0
        lblYV31TC.Content = 0
        lblYV31TP.Content = 0
        lblYV31TS.Content = 0
        lblYV32TC.Content = 0
        lblYV32TP.Content = 0
        lblYV32TS.Content = 0

    ' ### Diagnostic statistic ###
        If lstCounter Is Nothing OrElse lstCounter.Count = 0 Then
            ' With no records the method returns here. All TC, TP and TS labels stay at 0, the TP
            ' subtraction never runs, and the TS labels keep whatever visibility they had from the
            ' previous call.
            dgrdCounter.ItemsSource = Nothing
            dgrdCounter2.ItemsSource = Nothing
            dgrdCounter3.ItemsSource = Nothing
            ' The grids are cleared before returning so they do not keep rows from an earlier
            ' list.
            DoEvents(Me.Dispatcher)
            ' Returning here also leaves lblFilter, lblFilter2 and lblFilter3 with their previous
            ' visibility. The captions copied at the top of the method have already been updated.
            Return
        Else
            ' All three grids share the same list object as their source.
            dgrdCounter.ItemsSource = lstCounter
            ' All three grids get the same source at the same point in every branch of this
            ' method, so after any call they show the same rows as each other.
            dgrdCounter2.ItemsSource = lstCounter
            dgrdCounter3.ItemsSource = lstCounter
        End If
        ' Selection is cleared only after DoEvents, once the grids have taken the new source, so
        ' no row starts out selected.
        DoEvents(Me.Dispatcher)
        ' A SelectedIndex of -1 means no item is selected. This step runs before the loop, so if
        ' the loop raises an error, the grids are left on the full list with nothing selected.
        dgrdCounter.SelectedIndex = -1
        dgrdCounter2.SelectedIndex = -1
        dgrdCounter3.SelectedIndex = -1

        ' Collects the records that fall inside the date range. It replaces the grid source below
        ' only when both dates parse.
        ReportCounter = New List(Of UsageCounter)

        ' Each record is added to the TC labels unconditionally and to the TS labels only when its
        ' Data falls in the range. Example: three records with Pieces 5, 7 and 10, where only the
        ' last two are in range, give lblDoneTC 22 and lblDoneTS 17.
        For Each CurrentCounter As UsageCounter In lstCounter
            'Everitems
            lblDoneTC.Content += (CurrentCounter.Pieces)
            lblTimeTC.Content += (CurrentCounter.CuttingTime)
            lblXYTC.Content += (CurrentCounter.XYSpaceH1)
            lblXYTCH2.Content += (CurrentCounter.XYSpaceH2)
            ' Each letter's G0Space value goes only into the label for that letter. The order of
            ' these lines does not matter, because each line touches only its own label.
            lblXTC.Content += (CurrentCounter.XG0Space)
            lblYTC.Content += (CurrentCounter.YG0Space)
            lblZTC.Content += (CurrentCounter.ZG0Space)
            lblWTC.Content += (CurrentCounter.WG0Space)
            lblVTC.Content += (CurrentCounter.VG0Space)
            lblUTC.Content += (CurrentCounter.UG0Space)
            lblCTC.Content += (CurrentCounter.CG0Space)
            'Internal Varables
            lblYV1TC.Content += (CurrentCounter.YV1Counter)
            lblYV2TC.Content += (CurrentCounter.YV2Counter)
            lblYV3TC.Content += (CurrentCounter.YV3Counter)
            lblYV4TC.Content += (CurrentCounter.YV4Counter)
            lblYV5TC.Content += (CurrentCounter.YV5Counter)
            lblYV6TC.Content += (CurrentCounter.YV6Counter)
            lblYV7TC.Content += (CurrentCounter.YV7Counter)
            lblYV8TC.Content += (CurrentCounter.YV8Counter)
            lblYV9TC.Content += (CurrentCounter.YV9Counter)
            lblYV10TC.Content += (CurrentCounter.YV10Counter)
            lblYV11TC.Content += (CurrentCounter.YV11Counter)
            lblYV12TC.Content += (CurrentCounter.YV12Counter)
            lblYV13TC.Content += (CurrentCounter.YV13Counter)
            lblYV14TC.Content += (CurrentCounter.YV14Counter)
            lblYV15TC.Content += (CurrentCounter.YV15Counter)
            lblYV16TC.Content += (CurrentCounter.YV16Counter)
            lblYV17TC.Content += (CurrentCounter.YV17Counter)
            lblYV18TC.Content += (CurrentCounter.YV18Counter)
            lblYV19TC.Content += (CurrentCounter.YV19Counter)
            lblYV20TC.Content += (CurrentCounter.YV20Counter)
            lblYV21TC.Content += (CurrentCounter.YV21Counter)
            lblYV22TC.Content += (CurrentCounter.YV22Counter)
            lblYV23TC.Content += (CurrentCounter.YV23Counter)
            lblYV24TC.Content += (CurrentCounter.YV24Counter)
            lblYV25TC.Content += (CurrentCounter.YV25Counter)
            lblYV26TC.Content += (CurrentCounter.YV26Counter)
            lblYV27TC.Content += (CurrentCounter.YV27Counter)
            lblYV28TC.Content += (CurrentCounter.YV28Counter)
            lblYV29TC.Content += (CurrentCounter.YV29Counter)
            lblYV30TC.Content += (CurrentCounter.YV30Counter)
            lblYV31TC.Content += (CurrentCounter.YV31Counter)
            ' The date test that follows sits inside the loop, so dtpFrom.Text and dtpTo.Text are
            ' checked again for every record rather than read once before the loop.
            lblYV32TC.Content += (CurrentCounter.YV32Counter)
            'Total Selected
            If IsDate(dtpFrom.Text) And IsDate(dtpTo.Text) Then
                ' Both bounds are inclusive, so a record whose converted Data equals dtpTo is
                ' counted. This test is not inside a Try, so a Data value that CDate cannot
                ' convert raises the error out of this method.
                If CDate(CurrentCounter.Data) >= CDate(dtpFrom.Text) And CDate(CurrentCounter.Data) <= CDate(dtpTo.Text) Then
                    ' The And operator in the test above does not short-circuit. For each record,
                    ' both IsDate calls run, and whenever both dates parse, all four CDate calls
                    ' run as well. CDate reads text in the current culture's date format, so the
                    ' same text can give a different date, or fail IsDate, under another culture.
                    lblDoneTS.Content += (CurrentCounter.Pieces)
                    lblTimeTS.Content += (CurrentCounter.CuttingTime)
                    ' A passing record adds to the TS labels the same property values it added to
                    ' the TC labels. When all values are non-negative, a TS sum can therefore
                    ' never exceed the TC sum for the same measure.
                    lblXYTS.Content += (CurrentCounter.XYSpaceH1)
                    lblXYTSH2.Content += (CurrentCounter.XYSpaceH2)
                    lblXTS.Content += (CurrentCounter.XG0Space)
                    lblYTS.Content += (CurrentCounter.YG0Space)
                    lblZTS.Content += (CurrentCounter.ZG0Space)
                    lblWTS.Content += (CurrentCounter.WG0Space)
                    lblVTS.Content += (CurrentCounter.VG0Space)
                    lblUTS.Content += (CurrentCounter.UG0Space)
                    lblCTS.Content += (CurrentCounter.CG0Space)
                    ' The YV range sums mirror the YV total sums line for line: counter n goes
                    ' into label n.
                    lblYV1TS.Content += (CurrentCounter.YV1Counter)
                    lblYV2TS.Content += (CurrentCounter.YV2Counter)
                    lblYV3TS.Content += (CurrentCounter.YV3Counter)
                    lblYV4TS.Content += (CurrentCounter.YV4Counter)
                    lblYV5TS.Content += (CurrentCounter.YV5Counter)
                    lblYV6TS.Content += (CurrentCounter.YV6Counter)
                    lblYV7TS.Content += (CurrentCounter.YV7Counter)
                    lblYV8TS.Content += (CurrentCounter.YV8Counter)
                    lblYV9TS.Content += (CurrentCounter.YV9Counter)
                    lblYV10TS.Content += (CurrentCounter.YV10Counter)
                    lblYV11TS.Content += (CurrentCounter.YV11Counter)
                    lblYV12TS.Content += (CurrentCounter.YV12Counter)
                    lblYV13TS.Content += (CurrentCounter.YV13Counter)
                    lblYV14TS.Content += (CurrentCounter.YV14Counter)
                    lblYV15TS.Content += (CurrentCounter.YV15Counter)
                    lblYV16TS.Content += (CurrentCounter.YV16Counter)
                    lblYV17TS.Content += (CurrentCounter.YV17Counter)
                    lblYV18TS.Content += (CurrentCounter.YV18Counter)
                    lblYV19TS.Content += (CurrentCounter.YV19Counter)
                    lblYV20TS.Content += (CurrentCounter.YV20Counter)
                    lblYV21TS.Content += (CurrentCounter.YV21Counter)
                    lblYV22TS.Content += (CurrentCounter.YV22Counter)
                    lblYV23TS.Content += (CurrentCounter.YV23Counter)
                    lblYV24TS.Content += (CurrentCounter.YV24Counter)
                    lblYV25TS.Content += (CurrentCounter.YV25Counter)
                    lblYV26TS.Content += (CurrentCounter.YV26Counter)
                    lblYV27TS.Content += (CurrentCounter.YV27Counter)
                    lblYV28TS.Content += (CurrentCounter.YV28Counter)
                    lblYV29TS.Content += (CurrentCounter.YV29Counter)
                    lblYV30TS.Content += (CurrentCounter.YV30Counter)
                    lblYV31TS.Content += (CurrentCounter.YV31Counter)
                    lblYV32TS.Content += (CurrentCounter.YV32Counter)
                    ' Only records that passed the range test reach the filtered grid list.
                    ReportCounter.Add(CurrentCounter)
                End If
            End If
        Next
        ' The same both-dates test as inside the loop decides whether the TS labels are shown and
        ' which list the grids display.
        If IsDate(dtpFrom.Text) And IsDate(dtpTo.Text) Then
            ' The labels shown here are exactly the set the loop fills for the range: Done, Time,
            ' both XY sets, the seven letter labels, and YV1 to YV32.
            lblDoneTS.Visibility = Windows.Visibility.Visible
            lblTimeTS.Visibility = Windows.Visibility.Visible
            lblXYTS.Visibility = Windows.Visibility.Visible
            lblXYTSH2.Visibility = Windows.Visibility.Visible
            lblXTS.Visibility = Windows.Visibility.Visible
            lblYTS.Visibility = Windows.Visibility.Visible
            lblZTS.Visibility = Windows.Visibility.Visible
            lblWTS.Visibility = Windows.Visibility.Visible
            lblVTS.Visibility = Windows.Visibility.Visible
            lblUTS.Visibility = Windows.Visibility.Visible
            lblCTS.Visibility = Windows.Visibility.Visible
            lblYV1TS.Visibility = Windows.Visibility.Visible
            lblYV2TS.Visibility = Windows.Visibility.Visible
            lblYV3TS.Visibility = Windows.Visibility.Visible
            lblYV4TS.Visibility = Windows.Visibility.Visible
            lblYV5TS.Visibility = Windows.Visibility.Visible
            lblYV6TS.Visibility = Windows.Visibility.Visible
            lblYV7TS.Visibility = Windows.Visibility.Visible
            lblYV8TS.Visibility = Windows.Visibility.Visible
            lblYV9TS.Visibility = Windows.Visibility.Visible
            lblYV10TS.Visibility = Windows.Visibility.Visible
            lblYV11TS.Visibility = Windows.Visibility.Visible
            lblYV12TS.Visibility = Windows.Visibility.Visible
            lblYV13TS.Visibility = Windows.Visibility.Visible
            lblYV14TS.Visibility = Windows.Visibility.Visible
            lblYV15TS.Visibility = Windows.Visibility.Visible
            lblYV16TS.Visibility = Windows.Visibility.Visible
            lblYV17TS.Visibility = Windows.Visibility.Visible
            lblYV18TS.Visibility = Windows.Visibility.Visible
            lblYV19TS.Visibility = Windows.Visibility.Visible
            lblYV20TS.Visibility = Windows.Visibility.Visible
            lblYV21TS.Visibility = Windows.Visibility.Visible
            lblYV22TS.Visibility = Windows.Visibility.Visible
            lblYV23TS.Visibility = Windows.Visibility.Visible
            lblYV24TS.Visibility = Windows.Visibility.Visible
            lblYV25TS.Visibility = Windows.Visibility.Visible
            lblYV26TS.Visibility = Windows.Visibility.Visible
            lblYV27TS.Visibility = Windows.Visibility.Visible
            lblYV28TS.Visibility = Windows.Visibility.Visible
            lblYV29TS.Visibility = Windows.Visibility.Visible
            lblYV30TS.Visibility = Windows.Visibility.Visible
            lblYV31TS.Visibility = Windows.Visibility.Visible
            lblYV32TS.Visibility = Windows.Visibility.Visible
            ' The three lblFilter labels are shown and hidden together with the TS labels, so they
            ' are visible exactly when both dates parse.
            lblFilter.Visibility = Windows.Visibility.Visible
            lblFilter2.Visibility = Windows.Visibility.Visible
            lblFilter3.Visibility = Windows.Visibility.Visible
            ' ReportCounter is never Nothing here. A Count of 0 means no record fell in the range,
            ' so the grids are emptied while the TS labels still show 0.
            If ReportCounter Is Nothing OrElse ReportCounter.Count = 0 Then
                dgrdCounter.ItemsSource = Nothing
                dgrdCounter2.ItemsSource = Nothing
                dgrdCounter3.ItemsSource = Nothing
            Else
                ' ReportCounter is a separate list built in this call. It holds the same record
                ' objects as lstCounter, so the grids show only the in-range records, in the same
                ' order as in lstCounter.
                dgrdCounter.ItemsSource = ReportCounter
                dgrdCounter2.ItemsSource = ReportCounter
                dgrdCounter3.ItemsSource = ReportCounter
            End If
            ' The same order as above applies: the grids take the filtered source first, then
            ' selection is cleared.
            DoEvents(Me.Dispatcher)
            dgrdCounter.SelectedIndex = -1
            dgrdCounter2.SelectedIndex = -1
            dgrdCounter3.SelectedIndex = -1
        Else
            ' Without a valid range the TS labels are hidden but still hold 0, and the grids keep
            ' the full list set earlier. Hidden keeps the labels' layout space, so the rest of the
            ' window does not shift.
            lblDoneTS.Visibility = Windows.Visibility.Hidden
            ' This branch hides the same set of labels that the other branch shows. In every call
            ' that gets this far, all TS labels and lblFilter labels end up shown together or
            ' hidden together.
            lblTimeTS.Visibility = Windows.Visibility.Hidden
            lblXYTS.Visibility = Windows.Visibility.Hidden
            lblXYTSH2.Visibility = Windows.Visibility.Hidden
            lblXTS.Visibility = Windows.Visibility.Hidden
            lblYTS.Visibility = Windows.Visibility.Hidden
            lblZTS.Visibility = Windows.Visibility.Hidden
            lblWTS.Visibility = Windows.Visibility.Hidden
            lblVTS.Visibility = Windows.Visibility.Hidden
            lblUTS.Visibility = Windows.Visibility.Hidden
            lblCTS.Visibility = Windows.Visibility.Hidden
            lblYV1TS.Visibility = Windows.Visibility.Hidden
            lblYV2TS.Visibility = Windows.Visibility.Hidden
            lblYV3TS.Visibility = Windows.Visibility.Hidden
            lblYV4TS.Visibility = Windows.Visibility.Hidden
            lblYV5TS.Visibility = Windows.Visibility.Hidden
            lblYV6TS.Visibility = Windows.Visibility.Hidden
            lblYV7TS.Visibility = Windows.Visibility.Hidden
            lblYV8TS.Visibility = Windows.Visibility.Hidden
            lblFilter.Visibility = Windows.Visibility.Hidden
            lblFilter2.Visibility = Windows.Visibility.Hidden
            lblYV9TS.Visibility = Windows.Visibility.Hidden
            lblYV10TS.Visibility = Windows.Visibility.Hidden
            lblYV11TS.Visibility = Windows.Visibility.Hidden
            lblYV12TS.Visibility = Windows.Visibility.Hidden
            lblYV13TS.Visibility = Windows.Visibility.Hidden
            lblYV14TS.Visibility = Windows.Visibility.Hidden
            lblYV15TS.Visibility = Windows.Visibility.Hidden
            lblYV16TS.Visibility = Windows.Visibility.Hidden
            lblYV17TS.Visibility = Windows.Visibility.Hidden
            lblYV18TS.Visibility = Windows.Visibility.Hidden
            lblYV19TS.Visibility = Windows.Visibility.Hidden
            lblYV20TS.Visibility = Windows.Visibility.Hidden
            lblYV21TS.Visibility = Windows.Visibility.Hidden
            lblYV22TS.Visibility = Windows.Visibility.Hidden
            lblYV23TS.Visibility = Windows.Visibility.Hidden
            lblYV24TS.Visibility = Windows.Visibility.Hidden
            lblFilter.Visibility = Windows.Visibility.Hidden
            lblFilter2.Visibility = Windows.Visibility.Hidden
            lblFilter3.Visibility = Windows.Visibility.Hidden
            lblYV25TS.Visibility = Windows.Visibility.Hidden
            lblYV26TS.Visibility = Windows.Visibility.Hidden
            lblYV27TS.Visibility = Windows.Visibility.Hidden
            lblYV28TS.Visibility = Windows.Visibility.Hidden
            lblYV29TS.Visibility = Windows.Visibility.Hidden
            lblYV30TS.Visibility = Windows.Visibility.Hidden
            lblYV31TS.Visibility = Windows.Visibility.Hidden
            lblYV32TS.Visibility = Windows.Visibility.Hidden
        End If ' end filter
        ' The TP values depend only on the TC sums and ResetCounterValues, so the date range has
        ' no effect on them. They are computed whether or not the range is valid.
        Try
            ' Each since-reset amount is the total minus the value stored at the last reset.
            ' Example: 1200 total pieces with a reset value of 1000 gives 200. This runs after the
            ' loop because it reads the finished TC sums. If a line fails, E2 and the message are
            ' shown, and every TP label after it stays at 0.
            lblDoneTP.Content = lblDoneTC.Content - ResetCounterValues.Pieces
            ' Nothing limits the result at zero: a total of 800 with a reset value of 1000 shows
            ' -200. Like the sums in the loop, this subtraction is resolved at run time on the
            ' Object Content.
            lblTimeTP.Content = lblTimeTC.Content - ResetCounterValues.CuttingTime
            lblXYTP.Content = lblXYTC.Content - ResetCounterValues.XYSpaceH1
            ' The H2 XY value is subtracted with its own reset field, XYSpaceH2, separately from
            ' the plain XY value and its XYSpaceH1 reset.
            lblXYTPH2.Content = lblXYTCH2.Content - ResetCounterValues.XYSpaceH2
            lblXTP.Content = lblXTC.Content - ResetCounterValues.XG0Space
            lblYTP.Content = lblYTC.Content - ResetCounterValues.YG0Space
            lblZTP.Content = lblZTC.Content - ResetCounterValues.ZG0Space
            lblWTP.Content = lblWTC.Content - ResetCounterValues.WG0Space
            lblVTP.Content = lblVTC.Content - ResetCounterValues.VG0Space
            lblUTP.Content = lblUTC.Content - ResetCounterValues.UG0Space
            lblCTP.Content = lblCTC.Content - ResetCounterValues.CG0Space

            ' YV1 to YV32 follow the same rule: the TC sum minus ResetCounterValues for the same
            ' counter.
            lblYV1TP.Content = lblYV1TC.Content - ResetCounterValues.YV1Counter
            lblYV2TP.Content = lblYV2TC.Content - ResetCounterValues.YV2Counter
            lblYV3TP.Content = lblYV3TC.Content - ResetCounterValues.YV3Counter
            lblYV4TP.Content = lblYV4TC.Content - ResetCounterValues.YV4Counter
            lblYV5TP.Content = lblYV5TC.Content - ResetCounterValues.YV5Counter
            lblYV6TP.Content = lblYV6TC.Content - ResetCounterValues.YV6Counter
            lblYV7TP.Content = lblYV7TC.Content - ResetCounterValues.YV7Counter
            lblYV8TP.Content = lblYV8TC.Content - ResetCounterValues.YV8Counter
            lblYV9TP.Content = lblYV9TC.Content - ResetCounterValues.YV9Counter
            lblYV10TP.Content = lblYV10TC.Content - ResetCounterValues.YV10Counter
            lblYV11TP.Content = lblYV11TC.Content - ResetCounterValues.YV11Counter
            lblYV12TP.Content = lblYV12TC.Content - ResetCounterValues.YV12Counter
            lblYV13TP.Content = lblYV13TC.Content - ResetCounterValues.YV13Counter
            lblYV14TP.Content = lblYV14TC.Content - ResetCounterValues.YV14Counter
            lblYV15TP.Content = lblYV15TC.Content - ResetCounterValues.YV15Counter
            lblYV16TP.Content = lblYV16TC.Content - ResetCounterValues.YV16Counter
            ' These lines run in order from YV1 to YV32. A failure at counter n therefore leaves
            ' the lower counters with their results, while counter n and every higher one keep the
            ' 0 set before the loop.
            lblYV17TP.Content = lblYV17TC.Content - ResetCounterValues.YV17Counter
            lblYV18TP.Content = lblYV18TC.Content - ResetCounterValues.YV18Counter
            lblYV19TP.Content = lblYV19TC.Content - ResetCounterValues.YV19Counter
            lblYV20TP.Content = lblYV20TC.Content - ResetCounterValues.YV20Counter
            lblYV21TP.Content = lblYV21TC.Content - ResetCounterValues.YV21Counter
            lblYV22TP.Content = lblYV22TC.Content - ResetCounterValues.YV22Counter
            lblYV23TP.Content = lblYV23TC.Content - ResetCounterValues.YV23Counter
            lblYV24TP.Content = lblYV24TC.Content - ResetCounterValues.YV24Counter
            lblYV25TP.Content = lblYV25TC.Content - ResetCounterValues.YV25Counter
            lblYV26TP.Content = lblYV26TC.Content - ResetCounterValues.YV26Counter
            lblYV27TP.Content = lblYV27TC.Content - ResetCounterValues.YV27Counter
            lblYV28TP.Content = lblYV28TC.Content - ResetCounterValues.YV28Counter
            lblYV29TP.Content = lblYV29TC.Content - ResetCounterValues.YV29Counter
            lblYV30TP.Content = lblYV30TC.Content - ResetCounterValues.YV30Counter
            lblYV31TP.Content = lblYV31TC.Content - ResetCounterValues.YV31Counter
            lblYV32TP.Content = lblYV32TC.Content - ResetCounterValues.YV32Counter
        Catch ex As Exception
            ' E2 is joined straight to the exception text. After the message the method ends. The
            ' TC and TS labels, the grids and the label visibility stay as already set, and only
            ' the TP labels are affected by the failure.
            MsgBox("E2" & ex.Message())
        End Try
    End Sub

#End Region

End Class
