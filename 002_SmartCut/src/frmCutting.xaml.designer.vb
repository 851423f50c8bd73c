Partial Public Class frmCutting
    Inherits System.Windows.Window
    Implements System.Windows.Markup.IComponentConnector

    '''<summary>
    '''updPezziRedo control.
    '''</summary>

    '''<summary>
    '''updRoxyOgni control.
    '''</summary>

    '''<summary>
    '''lblRoxy control.
    '''</summary>

    '''<summary>
    '''Separator3 control.
    '''</summary>

    '''<summary>
    '''lblCounter control.
    '''</summary>

    '''<summary>
    '''imgSheet control.
    '''</summary>

    '''<summary>
    '''lblSheetsC control.
    '''</summary>

    '''<summary>
    '''grdSpessore control.
    '''</summary>

    '''<summary>
    '''TabItemIniLav control.
    '''</summary>

    '''<summary>
    '''GrdCut control.
    '''</summary>

    '''<summary>
    '''txtQR control.
    '''</summary>

    '''<summary>
    '''cmdStartCut control.
    '''</summary>

    '''<summary>
    '''lblMachineName control.
    '''</summary>

    '''<summary>
    '''grpAdvanced control.
    '''</summary>

    '''<summary>
    '''txtL1Bis control.
    '''</summary>

    '''<summary>
    '''Button4 control.
    '''</summary>

    '''<summary>
    '''lblMaterial control.
    '''</summary>

    '''<summary>
    '''lblCutOnly control.
    '''</summary>

    '''<summary>
    '''cboCutOnlyLBis control.
    '''</summary>

    '''<summary>
    '''cmdRoxy2 control.
    '''</summary>

    '''<summary>
    '''grpChangeCmd control.
    '''</summary>

    '''<summary>
    '''grdChangeCmd control.
    '''</summary>

    '''<summary>
    '''cmdUnlock2 control.
    '''</summary>

    '''<summary>
    '''cmdChangeBlade2 control.
    '''</summary>

    '''<summary>
    '''cmdToLeft2 control.
    '''</summary>

    '''<summary>
    '''cmdToRight2 control.
    '''</summary>

    '''<summary>
    '''cmdCambioTesta2 control.
    '''</summary>

    '''<summary>
    '''cmdTo0Y2 control.
    '''</summary>

    '''<summary>
    '''cmdUpY2 control.
    '''</summary>

    '''<summary>
    '''cmdTastierino control.
    '''</summary>

    '''<summary>
    '''imgAdvanced control.
    '''</summary>

    '''<summary>
    '''cmdVuoto control.
    '''</summary>

    '''<summary>
    '''imgVuoto control.
    '''</summary>

    '''<summary>
    '''cmdReader control.
    '''</summary>

    '''<summary>
    '''imgReaderV control.
    '''</summary>

    '''<summary>
    '''lblBar control.
    '''</summary>

    '''<summary>
    '''imgChange control.
    '''</summary>

    '''<summary>
    '''cmdResume control.
    '''</summary>

    '''<summary>
    '''lblApMode control.
    '''</summary>

    '''<summary>
    '''chkCaricaAuto control.
    '''</summary>

    '''<summary>
    '''updSheets control.
    '''</summary>

    '''<summary>
    '''cmdRicalcolaFogli control.
    '''</summary>

    '''<summary>
    '''imgRicalcolaFogli control.
    '''</summary>

    '''<summary>
    '''cmdConfigFeeder control.
    '''</summary>

    '''<summary>
    '''ImageCongFeed control.
    '''</summary>

    '''<summary>
    '''lblSheets control.
    '''</summary>

    '''<summary>
    '''TabItemSplash control.
    '''</summary>

    '''<summary>
    '''grdSplash control.
    '''</summary>

    '''<summary>
    '''Label3 control.
    '''</summary>

End Class
