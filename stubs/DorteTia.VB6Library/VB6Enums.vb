' Stand-in for the maker's VB6 support library (DorteTia.VB6Library): the VB6 type libraries'
' enums that the data controls name (VBRUN, MSDataListLib, MSAdodcLib, MSBind), with VB6's
' numbers.

Namespace DorteTia.VB6Library.VBRUN

    Public Enum OLEDropConstants
        vbOLEDropNone = 0
        vbOLEDropManual = 1
        vbOLEDropAutomatic = 2
    End Enum

    Public Enum OLEDragConstants
        vbOLEDragManual = 0
        vbOLEDragAutomatic = 1
    End Enum

    Public Enum DragOverConstants
        vbEnter = 0
        vbLeave = 1
        vbOver = 2
    End Enum

    Public Enum DragModeConstants
        vbManual = 0
        vbAutomatic = 1
    End Enum

    Public Enum DragConstants
        vbCancel = 0
        vbBeginDrag = 1
        vbEndDrag = 2
    End Enum

    Public Enum ClipBoardConstants
        vbCFText = 1
        vbCFBitmap = 2
        vbCFMetafile = 3
        vbCFDIB = 8
        vbCFPalette = 9
        vbCFEMetafile = 14
        vbCFFiles = 15
        vbCFRTF = -16639
    End Enum

    Public Enum VbClipboardConstants
        vbCFText = 1
        vbCFBitmap = 2
        vbCFMetafile = 3
        vbCFDIB = 8
        vbCFPalette = 9
        vbCFEMetafile = 14
        vbCFFiles = 15
        vbCFRTF = -16639
    End Enum

End Namespace

Namespace DorteTia.VB6Library.MSDataListLib

    ''' <summary>The two controls name the same values differently (dbl... and Flat/ThreeD).</summary>
    Public Enum AppearanceConstants
        dblFlat = 0
        dbl3D = 1
        Flat = 0
        ThreeD = 1
    End Enum

    Public Enum MatchEntryConstants
        dblBasicMatching = 0
        dblExtendedMatching = 1
        VbDlcNone = 0
        VbDlcExtendedMatching = 1
    End Enum

    Public Enum MousePointerConstants
        dblDefault = 0
        dblArrow = 1
        dblCross = 2
        dblIBeam = 3
        dblSizeAll = 5
        dblSizeNESW = 6
        dblSizeNS = 7
        dblSizeNWSE = 8
        dblSizeEW = 9
        dblUpArrow = 10
        dblHourglass = 11
        dblNoDrop = 12
        dblArrowHourglass = 13
        dblArrowQuestion = 14
        dblCustom = 99
        VbDefault = 0
    End Enum

    Public Enum StyleConstants
        VbDlcDropDown = 0
        VbDlcSimpleCombo = 1
        VbDlcDropDownList = 2
    End Enum

End Namespace

Namespace MSAdodcLib

    Public Enum BOFActionEnum
        adDoMoveFirst = 0
        adStayBOF = 1
    End Enum

    Public Enum EOFActionEnum
        adDoMoveLast = 0
        adStayEOF = 1
        adDoAddNew = 2
    End Enum

    Public Enum AppearanceEnum
        adFlat = 0
        ad3DBevel = 1
    End Enum

End Namespace

Namespace MSBind

    Public Enum UpdateMode
        vbUpdateWhenPropertyChanges = 0
        vbUsePropertyAttributes = 1
        vbUpdateWhenRowChanges = 2
    End Enum

End Namespace
