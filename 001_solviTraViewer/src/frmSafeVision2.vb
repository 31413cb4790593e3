Imports O2S.Components.PDFView4NET
Imports O2S.Components.PDFView4NET.Annotations
Imports Telerik.WinControls.UI
Imports Telerik.WinControls
Imports System.Runtime.InteropServices
Imports System.Diagnostics

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmSafeVision2
    Inherits Telerik.WinControls.UI.RadRibbonForm

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents btnAddS_Approved As Telerik.WinControls.UI.RadToggleButtonElement
    Friend WithEvents btnAddS_Rejected As Telerik.WinControls.UI.RadToggleButtonElement
    Friend WithEvents btnAddS_Private As Telerik.WinControls.UI.RadToggleButtonElement
    Friend WithEvents btnAddS_Secret As Telerik.WinControls.UI.RadToggleButtonElement
    Friend WithEvents btnAddS_Draft As Telerik.WinControls.UI.RadToggleButtonElement
    Friend WithEvents btnAddS_Final As Telerik.WinControls.UI.RadToggleButtonElement
    Friend WithEvents btnAddS_Attention As Telerik.WinControls.UI.RadToggleButtonElement
    Friend WithEvents btnAddS_ControlledCopy As Telerik.WinControls.UI.RadToggleButtonElement
    Friend WithEvents btnAddS_FYI As Telerik.WinControls.UI.RadToggleButtonElement
    Friend WithEvents itemPrint As Telerik.WinControls.UI.RadMenuItem
    Friend WithEvents itemDelete As Telerik.WinControls.UI.RadMenuItem
    Friend WithEvents RadMenuSeparatorItem1 As Telerik.WinControls.UI.RadMenuSeparatorItem
    Friend WithEvents itemExit As Telerik.WinControls.UI.RadMenuItem
    ''' <summary>
    ''' A Windows Forms timer raises Tick on the UI thread between window messages, and only while
    ''' Enabled is True, so a slow Tick handler freezes the whole viewer.
    ''' </summary>
    Friend WithEvents tmrSecurity As System.Windows.Forms.Timer
    Friend WithEvents pdfDocument As O2S.Components.PDFView4NET.PDFDocument
    Friend WithEvents PrintDialog1 As System.Windows.Forms.PrintDialog
    Friend WithEvents menuAnnotation As Telerik.WinControls.UI.RadContextMenu
    ''' <summary>
    ''' The theme manager and the theme component instances below make each theme available for
    ''' name-based selection, so removing one of these fields drops that theme from what can be
    ''' applied.
    ''' </summary>
    Friend WithEvents RadThemeManager1 As Telerik.WinControls.RadThemeManager
    Friend WithEvents TelerikMetroTheme1 As Telerik.WinControls.Themes.TelerikMetroTheme
    Friend WithEvents TelerikMetroBlueTheme1 As Telerik.WinControls.Themes.TelerikMetroBlueTheme
    Friend WithEvents VisualStudio2012LightTheme1 As Telerik.WinControls.Themes.VisualStudio2012LightTheme
    Friend WithEvents VisualStudio2012DarkTheme1 As Telerik.WinControls.Themes.VisualStudio2012DarkTheme
    Friend WithEvents AquaTheme1 As Telerik.WinControls.Themes.AquaTheme
    Friend WithEvents Windows7Theme1 As Telerik.WinControls.Themes.Windows7Theme
    Friend WithEvents Windows8Theme1 As Telerik.WinControls.Themes.Windows8Theme
    Friend WithEvents Office2013LightTheme1 As Telerik.WinControls.Themes.Office2013LightTheme
    Friend WithEvents Office2013DarkTheme1 As Telerik.WinControls.Themes.Office2013DarkTheme
    Friend WithEvents ribGroupViewStamp As Telerik.WinControls.UI.RadRibbonBarGroup
    Friend WithEvents btnRemoveAllAnnotations As Telerik.WinControls.UI.RadButtonElement
    Friend WithEvents btnToggleAnnotations As Telerik.WinControls.UI.RadToggleButtonElement
    ''' <summary>
    ''' btnNextAnnotation is a plain button, but btnNextRedaction further down is a toggle element,
    ''' so the redaction version keeps a pressed state after it is clicked.
    ''' </summary>
    Friend WithEvents btnNextAnnotation As Telerik.WinControls.UI.RadButtonElement
    Friend WithEvents ribGroupRedaction As Telerik.WinControls.UI.RadRibbonBarGroup
    Friend WithEvents ribTabStamp As Telerik.WinControls.UI.RibbonTab
    Friend WithEvents btnAddRedaction As Telerik.WinControls.UI.RadToggleButtonElement
    Friend WithEvents btnEditRedaction As Telerik.WinControls.UI.RadToggleButtonElement
    Friend WithEvents btnToggleRedactions As Telerik.WinControls.UI.RadToggleButtonElement
    Friend WithEvents btnNextRedaction As Telerik.WinControls.UI.RadToggleButtonElement
    Friend WithEvents itemEnglish As Telerik.WinControls.UI.RadMenuItem
    Friend WithEvents itemTurkish As Telerik.WinControls.UI.RadMenuItem
    Friend WithEvents itemArabic As Telerik.WinControls.UI.RadMenuItem
    Friend WithEvents itemChangeLanguage As Telerik.WinControls.UI.RadMenuItem
    Friend WithEvents itemChangeTheme As Telerik.WinControls.UI.RadMenuItem
    Friend WithEvents RadMenuSeparatorItem2 As Telerik.WinControls.UI.RadMenuSeparatorItem
    Friend WithEvents btnSaveTheme As Telerik.WinControls.UI.RadButtonElement
    Friend WithEvents lblNotes As Telerik.WinControls.UI.RadLabelElement
    ''' <summary>
    ''' btnReload and pnlLog's text box mix a standard Windows Forms Button with Telerik controls,
    ''' so they do not share one styling system.
    ''' </summary>
    Friend WithEvents btnReload As System.Windows.Forms.Button
    Friend WithEvents pnlLog As Telerik.WinControls.UI.RadCollapsiblePanel

    'Const
    Const SOLVITRA_FLAG As Integer = 2048

    'Variables
    Private lastX As Integer
    ''' <summary>
    ''' Integer fields such as lastX and lastY start at 0, and Boolean fields such as the scrolling
    ''' flags start False until code sets them.
    ''' </summary>
    Private lastY As Integer
    Private is_vertical_scrolling As Boolean
    Private is_horizontal_scrolling As Boolean
    Private view_mode As enViewModes
    ''' <summary>
    ''' last_search_value and gLastSearchValue are two unrelated String fields, both Nothing at
    ''' start, and setting one leaves the other unchanged.
    ''' </summary>
    Private last_search_value As String

    Private gPrivileges As Integer
    Private gKey As String
    Private gTitle As String
    ''' <summary>
    ''' The posting and data URL strings are Nothing until assigned, so any request built from them
    ''' needs them filled in first.
    ''' </summary>
    Private gAnnotationChangePostingURL As String
    Private gRedactionChangePostingURL As String
    Private gGetAnnotationDataURL As String
    Private gGetRedactionDataURL As String
    Private gLogDataPostingURL As String
    Private gVersionInfo As String
    Private gAuthor As String
    Private gRedactionMode As Boolean
    Private gSelectedStamp As enumStamps
    ''' <summary>
    ''' gColAnnotations, the two session lists and gVisitedResults are Nothing until an instance is
    ''' created, and calling Add on one before that raises NullReferenceException.
    ''' </summary>
    Private gColAnnotations As List(Of PDFAnnotation)
    Private gArrowSelected As Boolean
    ''' <summary>
    ''' PDFAnnotationFlags is a flags enumeration, so these defaults start with no bits set and are
    ''' built by combining members with Or.
    ''' </summary>
    Private gDefaultRedactionFlags As Annotations.PDFAnnotationFlags
    Private gDefaultAnnotationsFlags As Annotations.PDFAnnotationFlags
    ''' <summary>
    ''' gSelectedAnnotation is Nothing whenever no annotation is held, so code reading it must test
    ''' for Nothing first.
    ''' </summary>
    Private gSelectedAnnotation As PDFAnnotation
    ''' <summary>
    ''' These page-number fields start at 0 before any search result has been recorded.
    ''' </summary>
    Private gMostRecentlyFoundAnnotationPageNo As Integer
    Private gMostRecentlyFoundRedactionPageNo As Integer
    Private gAnnotations_InThisSession_Created As List(Of PDFAnnotation)
    Private gAnnotations_InThisSession_Deleted As List(Of Integer)
    ''' <summary>
    ''' gAnnotations_Modified and gRedactions_Modified are separate, so a change to one kind leaves
    ''' the other flag False.
    ''' </summary>
    Private gAnnotations_Modified As Boolean
    Private gRedactions_Modified As Boolean
    Private gDoNotShowMsgAfterSave As Boolean
    Private gSearchBy As String
    Private gIsDeployedClickOnce As Boolean
    ''' <summary>
    ''' These enabled flags are plain Booleans kept apart from the controls' own Enabled properties,
    ''' so the two can disagree until code copies one to the other.
    ''' </summary>
    Private gAddAnnotationButtonEnabled As Boolean
    Private gRemoveAllAnnotationsButtonEnabled As Boolean
    Private gToggleAnnotationsButtonEnabled As Boolean
    Private gAddRedactionButtonEnabled As Boolean
    Private gEditRedactionButtonEnabled As Boolean
    Private gToggleRedactionsButtonEnabled As Boolean
    Private gIncrementalSearchStarted As Boolean
    Private gVisitedResults As List(Of String)
    Private gLastSearchValue As String
    Private gSelectedTheme As String
    Private gDocumentURL As String

    Private Enum enViewModes
        FIT_WIDTH = 1
        FIT_HEIGHT = 2
        FIT_ALL = 3
        NONE = 4
    End Enum

    Private Enum enumStamps
        NONE = 0
        APPROVED = 1
        REJECTED = 2
        [PRIVATE] = 3
        SECRET = 4
        DRAFT = 5
        FINAL = 6
        ATTENTION = 7
        CONTROLLED_COPY = 8
        FYI = 9
    End Enum

    ' Privilege bits of the ticket (field 1) checked by name.
    Private Enum enumPrivilege
        privExportAsImage = 8
        privPrintDocument = 32
        privAnnotate = 512
        privManageRedactions = 8192
    End Enum

    'Constant strings
    Private Const VIEWER_TICKET_EXTENSION As String = ".envt"
    ''' <summary>
    ''' Both extension constants include the leading dot, so they can be appended directly to a base
    ''' file name or passed to Path.ChangeExtension.
    ''' </summary>
    Private Const VIEWER_DOCUMENT_EXTENSION As String = ".envd"
    Private Const VIEWER_DELIMITER_LENGTH As Integer = 30
    ''' <summary>
    ''' Being an Integer constant, the note size is fixed at compile time rather than derived from
    ''' screen scaling at run time.
    ''' </summary>
    Private Const NOTE_SIZE As Integer = 48 '32 * 1.5


    ''' <summary>
    ''' DllImport routes calls of this empty Sub to the native SHChangeNotify function, so its body
    ''' is never run. wEventId selects the shell event and uFlags tells the shell how to read
    ''' dwItem1 and dwItem2.
    ''' </summary>
    <DllImport("shell32.dll")> _
Public Shared Sub SHChangeNotify(ByVal wEventId As Integer, ByVal uFlags As Integer, ByVal dwItem1 As Integer, ByVal dwItem2 As Integer)
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Try with Finally makes sure the base class disposes the form's window and controls even
        ' if releasing the components container throws.
        Try
            ' disposing is False when the call comes from finalization, and components is Nothing
            ' when the designer added no components, so the container is released only on an
            ' explicit Dispose with components present.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' The base Dispose call must run in every case, since it frees the form's own handle
            ' and child controls.
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
