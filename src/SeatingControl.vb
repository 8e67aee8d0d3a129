' Renders a theatre seat map as a div whose children let client script pick seats and report them
' back through a hidden field. OnInit adds that hidden field under a fixed id, so a posted value
' is restored into it and SelectedSeatsString can read it. OnPreRender runs under the invariant
' culture: it zeroes SeatsToAllocate for categories with any unallocated area, builds a
' SeatingHtmlGenerator from the control's settings, adds screen, areas, row labels and a
' validation popup, then registers a startup script. That script writes the theatre, current
' selections, options and validation messages into global JavaScript variables. All settings must
' be set before pre-render, because the generator and the script copy them then.
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Text
Imports System.Web.Script.Serialization
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports System.ComponentModel
Imports System.Globalization


''' <summary>
''' Every option is a plain field-backed property with no view state, so values set in code exist
''' only for the current request and must be set again on each postback before pre-render.
''' </summary>
<DefaultProperty("Text")> _
<ToolboxData("<{0}:SeatPicker runat=server></{0}:SeatPicker>")> _
Public Class SeatingControl
    Inherits WebControl
    Implements INamingContainer
    ''' <summary>
    ''' Only Y turns sofa handling on, since every check compares against Y. Y is the first member
    ''' (0), so an unset CinemaSofaEnabled counts as enabled.
    ''' </summary>
    Public Enum YesOrNo
        Y
        N
    End Enum
    ''' <summary>
    ''' The member name, lowercased, is sent to the page as m_selectionMode ("seatbyseat" or
    ''' "sequential"). SeatBySeat is member 0 and so is the default.
    ''' </summary>
    Public Enum SeatMovementTypeEnum
        SeatBySeat
        Sequential
    End Enum
    'Data Model Variables
    Private _SeatDataModel As visSeatingData.Theatre
    Private _InvalidAreaSelectedMsg As String
    Private _InvalidSeatSelectedMsg As String
    Private _AllSeatsAllocatedMsg As String
    ''' <summary>
    ''' Each Allow* flag pairs with a *Msg string. A False flag makes GetValidationRules send that
    ''' message under a fixed rule key, while True sends nothing for that rule.
    ''' </summary>
    Private _AllowSingleSeatBetweenSeats As Boolean
    Private _AllowSingleSeatBetweenSeatsMsg As String

    Private _ImageFormat As String
    Private _AllowSingleSeatGapFromSoldSeats As Boolean
    Private _AllowSingleSeatGapFromSoldSeatsMsg As String
    Private _AllowSingleSeatGapFromAisle As Boolean
    Private _AllowSingleSeatGapFromAisleMsg As String
    Private _MsgIncorrectNumOfSeatsSelected As String
    Private _ValidationMultipleNumberOfSeats As String

    ''' <summary>
    ''' Unlike the Allow* flags above, this adds its rule key when True.
    ''' </summary>
    Private _AllowWheelchairSeatPurchase As Boolean
    Private _RequireWheelchairToPurchaseCompanionSeat As Boolean
    Private _RequireWheelchairToPurchaseCompanionSeatMsg As String
    Private _WarnCompanionSeatsRemovedWithWheelchairMsg As String

    Private _WarnCompanionSeatWithoutWheelchairSeat As Boolean
    Private _WarnCompanionSeatWithoutWheelchairSeatMsg As String

    Private _ShowWheelchairSeats As Boolean
    Private _CreateLegacyCompanionSeats As Boolean
    Private _ShowHouseSeats As Boolean
    Private _ShowPlaceholderSeats As Boolean
    Private _ShowPlaceHolderSeatsStatus As Boolean
    Private _ShowMouseHoverToolTips As Boolean
    Private _SpecialSeatsFollowLogic As Boolean
    Private _ImageStore As String

    ''' <summary>
    ''' Defaults to Y (enum value 0), so sofa handling is on unless set to N.
    ''' </summary>
    Private _CinemaSofaEnabled As YesOrNo

    Public Property SeatDataModel() As visSeatingData.Theatre
        Get
            Return Me._SeatDataModel
        End Get
        Set(value As visSeatingData.Theatre)
            Me._SeatDataModel = value
        End Set
    End Property

    Public Property InvalidAreaSelectedMsg() As String
        Get
            Return Me._InvalidAreaSelectedMsg
        End Get
        Set(value As String)
            Me._InvalidAreaSelectedMsg = value
        End Set
    End Property

    Public Property InvalidSeatSelectedMsg() As String
        Get
            Return Me._InvalidSeatSelectedMsg
        End Get
        Set(value As String)
            Me._InvalidSeatSelectedMsg = value
        End Set
    End Property

    Public Property AllSeatsAllocatedMsg() As String
        Get
            Return Me._AllSeatsAllocatedMsg
        End Get
        Set(value As String)
            Me._AllSeatsAllocatedMsg = value
        End Set
    End Property

    Public Property AllowSingleSeatBetweenSeats() As Boolean
        Get
            Return Me._AllowSingleSeatBetweenSeats
        End Get
        Set(value As Boolean)
            Me._AllowSingleSeatBetweenSeats = value
        End Set
    End Property

    Public Property AllowSingleSeatBetweenSeatsMsg() As String
        Get
            Return Me._AllowSingleSeatBetweenSeatsMsg
        End Get
        Set(value As String)
            Me._AllowSingleSeatBetweenSeatsMsg = value
        End Set
    End Property

    Public Property ImageFormat() As String
        Get
            Return Me._ImageFormat
        End Get
        Set(value As String)
            Me._ImageFormat = value
        End Set
    End Property

    Public Property AllowSingleSeatGapFromSoldSeats() As Boolean
        Get
            Return Me._AllowSingleSeatGapFromSoldSeats
        End Get
        Set(value As Boolean)
            Me._AllowSingleSeatGapFromSoldSeats = value
        End Set
    End Property

    Public Property AllowSingleSeatGapFromSoldSeatsMsg() As String
        Get
            Return Me._AllowSingleSeatGapFromSoldSeatsMsg
        End Get
        Set(value As String)
            Me._AllowSingleSeatGapFromSoldSeatsMsg = value
        End Set
    End Property

    Public Property AllowSingleSeatGapFromAisle() As Boolean
        Get
            Return Me._AllowSingleSeatGapFromAisle
        End Get
        Set(value As Boolean)
            Me._AllowSingleSeatGapFromAisle = value
        End Set
    End Property

    Public Property AllowSingleSeatGapFromAisleMsg() As String
        Get
            Return Me._AllowSingleSeatGapFromAisleMsg
        End Get
        Set(value As String)
            Me._AllowSingleSeatGapFromAisleMsg = value
        End Set
    End Property

    Public Property MsgIncorrectNumOfSeatsSelected() As String
        Get
            Return Me._MsgIncorrectNumOfSeatsSelected
        End Get
        Set(value As String)
            Me._MsgIncorrectNumOfSeatsSelected = value
        End Set
    End Property

    Public Property ValidationMultipleNumberOfSeats() As String
        Get
            Return Me._ValidationMultipleNumberOfSeats
        End Get
        Set(value As String)
            Me._ValidationMultipleNumberOfSeats = value
        End Set
    End Property

    Public Property AllowWheelchairSeatPurchase() As Boolean
        Get
            Return Me._AllowWheelchairSeatPurchase
        End Get
        Set(value As Boolean)
            Me._AllowWheelchairSeatPurchase = value
        End Set
    End Property

    Public Property RequireWheelchairToPurchaseCompanionSeat() As Boolean
        Get
            Return Me._RequireWheelchairToPurchaseCompanionSeat
        End Get
        Set(value As Boolean)
            Me._RequireWheelchairToPurchaseCompanionSeat = value
        End Set
    End Property

    Public Property RequireWheelchairToPurchaseCompanionSeatMsg() As String
        Get
            Return Me._RequireWheelchairToPurchaseCompanionSeatMsg
        End Get
        Set(value As String)
            Me._RequireWheelchairToPurchaseCompanionSeatMsg = value
        End Set
    End Property

    Public Property WarnCompanionSeatsRemovedWithWheelchairMsg() As String
        Get
            Return Me._WarnCompanionSeatsRemovedWithWheelchairMsg
        End Get
        Set(value As String)
            Me._WarnCompanionSeatsRemovedWithWheelchairMsg = value
        End Set
    End Property

    Public Property WarnCompanionSeatWithoutWheelchairSeat() As Boolean
        Get
            Return Me._WarnCompanionSeatWithoutWheelchairSeat
        End Get
        Set(value As Boolean)
            Me._WarnCompanionSeatWithoutWheelchairSeat = value
        End Set
    End Property

    Public Property WarnCompanionSeatWithoutWheelchairSeatMsg() As String
        Get
            Return Me._WarnCompanionSeatWithoutWheelchairSeatMsg
        End Get
        Set(value As String)
            Me._WarnCompanionSeatWithoutWheelchairSeatMsg = value
        End Set
    End Property

    Public Property ShowWheelchairSeats() As Boolean
        Get
            Return Me._ShowWheelchairSeats
        End Get
        Set(value As Boolean)
            Me._ShowWheelchairSeats = value
        End Set
    End Property

    Public Property CreateLegacyCompanionSeats() As Boolean
        Get
            Return Me._CreateLegacyCompanionSeats
        End Get
        Set(value As Boolean)
            Me._CreateLegacyCompanionSeats = value
        End Set
    End Property

    Public Property ShowHouseSeats() As Boolean
        Get
            Return Me._ShowHouseSeats
        End Get
        Set(value As Boolean)
            Me._ShowHouseSeats = value
        End Set
    End Property

    Public Property ShowPlaceholderSeats() As Boolean
        Get
            Return Me._ShowPlaceholderSeats
        End Get
        Set(value As Boolean)
            Me._ShowPlaceholderSeats = value
        End Set
    End Property

    Public Property ShowPlaceHolderSeatsStatus() As Boolean
        Get
            Return Me._ShowPlaceHolderSeatsStatus
        End Get
        Set(value As Boolean)
            Me._ShowPlaceHolderSeatsStatus = value
        End Set
    End Property

    Public Property ShowMouseHoverToolTips() As Boolean
        Get
            Return Me._ShowMouseHoverToolTips
        End Get
        Set(value As Boolean)
            Me._ShowMouseHoverToolTips = value
        End Set
    End Property

    Public Property SpecialSeatsFollowLogic() As Boolean
        Get
            Return Me._SpecialSeatsFollowLogic
        End Get
        Set(value As Boolean)
            Me._SpecialSeatsFollowLogic = value
        End Set
    End Property

    Public Property ImageStore() As String
        Get
            Return Me._ImageStore
        End Get
        Set(value As String)
            Me._ImageStore = value
        End Set
    End Property

    Public Property CinemaSofaEnabled() As YesOrNo
        Get
            Return Me._CinemaSofaEnabled
        End Get
        Set(value As YesOrNo)
            Me._CinemaSofaEnabled = value
        End Set
    End Property

    <Bindable(True)> _
    <DefaultValue("")> _
    <Category("Appearance")> _
    <Localizable(True)> _
    Public ReadOnly Property SelectedSeatsString() As String
        Get
            ' The hidden field is a direct child added in OnInit, so FindControl finds it by its
            ' plain ID. Reading this before OnInit has run finds no control. After a postback the
            ' value is whatever client script wrote into the field.
            Dim s As HiddenField = CType(Me.FindControl("SelectedSeatsHiddenField"), HiddenField)
            Return s.Value
        End Get
    End Property


    Private _SeatMovementType As SeatMovementTypeEnum
    Private _IncludeSeatName As Boolean
    Private _IncludeRowDescription As Boolean
    Private _RowDescriptionWidth As Integer
    Private _AllowPartSelectionUnusedSofas As Boolean
    Private _AllowPartSelectionUsedSofas As Boolean
    Private _PartiallySelectedSofaMsg As String
    Private _UseAlternateLanguage As Boolean
    ''' <summary>
    ''' Must be non-null by pre-render, because InitControlGenerator calls ToList on it.
    ''' </summary>
    Private _SeatImageSizes As Integer()
    ''' <summary>
    ''' Created anew in each pre-render by InitControlGenerator; every Add* method depends on it
    ''' existing.
    ''' </summary>
    Private _HtmlGenerator As SeatingHtmlGenerator
    ''' <summary>
    ''' Set in OnInit and used by InjectJsonToPage to look up the hidden field's client ID.
    ''' </summary>
    Private _HiddenFieldId As String

    Public Property SeatMovementType() As SeatMovementTypeEnum
        Get
            Return Me._SeatMovementType
        End Get
        Set(value As SeatMovementTypeEnum)
            Me._SeatMovementType = value
        End Set
    End Property

    Public Property IncludeSeatName() As Boolean
        Get
            Return Me._IncludeSeatName
        End Get
        Set(value As Boolean)
            Me._IncludeSeatName = value
        End Set
    End Property

    Public Property IncludeRowDescription() As Boolean
        Get
            Return Me._IncludeRowDescription
        End Get
        Set(value As Boolean)
            Me._IncludeRowDescription = value
        End Set
    End Property

    Public Property RowDescriptionWidth() As Integer
        Get
            Return Me._RowDescriptionWidth
        End Get
        Set(value As Integer)
            Me._RowDescriptionWidth = value
        End Set
    End Property

    Public Property AllowPartSelectionUnusedSofas() As Boolean
        Get
            Return Me._AllowPartSelectionUnusedSofas
        End Get
        Set(value As Boolean)
            Me._AllowPartSelectionUnusedSofas = value
        End Set
    End Property

    Public Property AllowPartSelectionUsedSofas() As Boolean
        Get
            Return Me._AllowPartSelectionUsedSofas
        End Get
        Set(value As Boolean)
            Me._AllowPartSelectionUsedSofas = value
        End Set
    End Property

    Public Property PartiallySelectedSofaMsg() As String
        Get
            Return Me._PartiallySelectedSofaMsg
        End Get
        Set(value As String)
            Me._PartiallySelectedSofaMsg = value
        End Set
    End Property

    Public Property UseAlternateLanguage() As Boolean
        Get
            Return Me._UseAlternateLanguage
        End Get
        Set(value As Boolean)
            Me._UseAlternateLanguage = value
        End Set
    End Property

    Public Property SeatImageSizes() As Integer()
        Get
            Return Me._SeatImageSizes
        End Get
        Set(value As Integer())
            Me._SeatImageSizes = value
        End Set
    End Property

    Private Property HtmlGenerator() As SeatingHtmlGenerator
        Get
            Return Me._HtmlGenerator
        End Get
        Set(value As SeatingHtmlGenerator)
            Me._HtmlGenerator = value
        End Set
    End Property

    Private Property HiddenFieldId() As String
        Get
            Return Me._HiddenFieldId
        End Get
        Set(value As String)
            Me._HiddenFieldId = value
        End Set
    End Property

    Private _WheelChairSelected As String
    Private _UnallocatedAreaSelected As String
    Private _SinglePartiallyFilledSofa As String
    Private _ChangeAreaSpecific As String
    Private _ChangeAreaGeneric As Object
    ''' <summary>
    ''' Written to the page as m_isSeatFirst (true/false).
    ''' </summary>
    Private _SeatFirstOrder As Boolean = False
    ''' <summary>
    ''' Written unquoted as the JavaScript number m_seatsToAllocate.
    ''' </summary>
    Private _MaxTickets As Integer
    ''' <summary>
    ''' May be left null; InjectJsonToPage then serializes an empty object {}.
    ''' </summary>
    Private _AreaCategoryNames As IDictionary(Of String, String)

    Public Property WheelChairSelected() As String
        Get
            Return Me._WheelChairSelected
        End Get
        Set(value As String)
            Me._WheelChairSelected = value
        End Set
    End Property

    Public Property UnallocatedAreaSelected() As String
        Get
            Return Me._UnallocatedAreaSelected
        End Get
        Set(value As String)
            Me._UnallocatedAreaSelected = value
        End Set
    End Property

    Public Property SinglePartiallyFilledSofa() As String
        Get
            Return Me._SinglePartiallyFilledSofa
        End Get
        Set(value As String)
            Me._SinglePartiallyFilledSofa = value
        End Set
    End Property

    Public Property ChangeAreaSpecific() As String
        Get
            Return Me._ChangeAreaSpecific
        End Get
        Set(value As String)
            Me._ChangeAreaSpecific = value
        End Set
    End Property

    Public Property ChangeAreaGeneric() As Object
        Get
            Return Me._ChangeAreaGeneric
        End Get
        Set(value As Object)
            Me._ChangeAreaGeneric = value
        End Set
    End Property

    Public Property SeatFirstOrder() As Boolean
        Get
            Return Me._SeatFirstOrder
        End Get
        Set(value As Boolean)
            Me._SeatFirstOrder = value
        End Set
    End Property

    Public Property MaxTickets() As Integer
        Get
            Return Me._MaxTickets
        End Get
        Set(value As Integer)
            Me._MaxTickets = value
        End Set
    End Property

    Public Property AreaCategoryNames() As IDictionary(Of String, String)
        Get
            Return Me._AreaCategoryNames
        End Get
        Set(value As IDictionary(Of String, String))
            Me._AreaCategoryNames = value
        End Set
    End Property

    Public Sub New()
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)
        ' Overwrites any "class" entry already present in Attributes; the client stylesheet and
        ' script target this class.
        Me.Attributes("class") = "Seating-Control"
    End Sub

    Protected Overrides ReadOnly Property TagKey() As HtmlTextWriterTag
        Get
            ' Makes the outer rendered element a div, so the hidden field, theatre container and
            ' popup are rendered inside it.
            Return HtmlTextWriterTag.Div
        End Get
    End Property

    Protected Overrides Sub OnInit(ByVal e As EventArgs)
        MyBase.OnInit(e)
        ' The hidden field is created in OnInit so it exists before post data is loaded; the
        ' posted seat string is then restored into it on postback.
        Dim hiddenFieldName As String = "SelectedSeatsHiddenField"
        Dim hiddenField As New HiddenField()
        ' Static mode renders the id as exactly "SelectedSeatsHiddenField", without the
        ' naming-container prefix, so client script and SelectedSeatsString both use this one
        ' fixed name.
        hiddenField.ClientIDMode = ClientIDMode.Static
        hiddenField.ID = hiddenFieldName
        Me.HiddenFieldId = hiddenField.ID
        Me.Controls.Add(hiddenField)
    End Sub

    Protected Overrides Sub OnPreRender(ByVal e As EventArgs)
        MyBase.OnPreRender(e)
        ' Generated HTML and script are built under the invariant culture, so numbers keep a
        ' period decimal separator whatever the request culture. Under a comma-decimal culture,
        ' 12.5 would otherwise be written as "12,5" and break the JSON or style values.
        Dim thread = System.Threading.Thread.CurrentThread
        Dim previousCulture = thread.CurrentCulture
        thread.CurrentCulture = CultureInfo.InvariantCulture
        Try
            ' Order matters: the model is normalised first so the generator and serialized data
            ' see the zeroed categories. The generator must exist before any Add* call. The script
            ' goes last because it needs the finished model and the hidden field.
            InitDataModel()
            InitControlGenerator()
            AddTheatreContainer()
            AddValidationPopupControl()
            InjectJsonToPage()
        Finally
            ' Runs even if any step throws, so the thread never keeps the invariant culture after
            ' this request step.
            thread.CurrentCulture = previousCulture
        End Try

    End Sub

    ''' <summary>
    ''' A category keeps its SeatsToAllocate only when every one of its areas uses allocated
    ''' seating. For example, areas [allocated, unallocated] set it to 0, so GetSelectedSeatsData
    ''' later drops that category. A category with no areas keeps its value, because the flag starts
    ''' True.
    ''' </summary>
    Private Sub InitDataModel()

        For Each category In SeatDataModel.AreaCategories.Values
            Dim allAreasAllocated As Boolean = True
            For Each area In category.Areas
                If area.IsAllocatedSeating = False Then
                    allAreasAllocated = False
                    ' A single unallocated area is enough to decide the category, so the scan
                    ' stops there.
                    Exit For
                End If

            Next
            If allAreasAllocated = False Then
                category.SeatsToAllocate = 0
            End If

        Next
    End Sub

    Private Sub InitControlGenerator()
        ' Copies the current settings into a new generator. Changes made to these properties after
        ' this point do not reach the markup in this request. The control's Width Unit is passed
        ' on as ControlWidth, and the sofa enum becomes a Boolean that is True only for Y.
        HtmlGenerator = New SeatingHtmlGenerator(SeatDataModel) With { _
                                                                .IncludeSeatNames = Me.IncludeSeatName,
                                                                .UseAlternateLanguage = Me.UseAlternateLanguage,
                                                                .AllowPartSelectionUsedSofas = Me.AllowPartSelectionUsedSofas,
                                                                .ImageStore = Me.ImageStore,
                                                                .IncludeRowDescription = Me.IncludeRowDescription,
                                                                .RowDescriptionWidth = Me.RowDescriptionWidth,
                                                                .ShowHouseSeats = Me.ShowHouseSeats,
                                                                .ShowWheelchairSeats = Me.ShowWheelchairSeats,
                                                                .ShowPlaceholderSeats = Me.ShowPlaceholderSeats,
                                                                .CinemaSofaEnabled = (Me.CinemaSofaEnabled = YesOrNo.Y),
                                                                .ControlWidth = Me.Width,
                                                                .SeatImageSizes = SeatImageSizes.ToList(),
                                                                .ImageFormat = Me.ImageFormat,
                                                                .ShowPlaceHolderSeatsStatus = Me.ShowPlaceHolderSeatsStatus
                                                                }

    End Sub

    Private Sub AddHiddenField()

        Dim hiddenField As HiddenField = HtmlGenerator.GenerateHiddenField()
        Me.HiddenFieldId = hiddenField.ID
        Me.Controls.Add(hiddenField)

    End Sub

    Private Sub AddTheatreContainer()

        ' The screen is added before the theatre, so it renders first inside the container. The
        ' container follows the hidden field added in OnInit and precedes the popup.
        Dim container As System.Web.UI.HtmlControls.HtmlGenericControl = HtmlGenerator.GetTheatreContainer()
        AddScreen(container)
        AddTheatre(container)
        Me.Controls.Add(container)

    End Sub

    Private Sub AddRightRowLabels(ByVal Parent As System.Web.UI.HtmlControls.HtmlControl)
        ' Holds one row-label block per area, in SeatDataModel.Areas order. Only the CSS class
        ' tells it apart from the left container.
        Dim RowLabelsContainerRight As HtmlGenericControl = New HtmlGenericControl("div")
        RowLabelsContainerRight.Attributes("class") = "Seating-RowLabelContainer Seating-RowLabelContainer-Right"
        For Each area As visSeatingData.Area In SeatDataModel.Areas
            RowLabelsContainerRight.Controls.Add(HtmlGenerator.GenerateRowLabels(area))
        Next
        Parent.Controls.Add(RowLabelsContainerRight)
    End Sub

    Private Sub AddLeftRowLabels(ByVal Parent As System.Web.UI.HtmlControls.HtmlControl)
        ' Built exactly like the right container, from the same GenerateRowLabels output, so both
        ' sides show identical labels.
        Dim RowLabelsContainerLeft As HtmlGenericControl = New HtmlGenericControl("div")
        RowLabelsContainerLeft.Attributes("class") = "Seating-RowLabelContainer Seating-RowLabelContainer-Left"
        For Each area As visSeatingData.Area In SeatDataModel.Areas
            RowLabelsContainerLeft.Controls.Add(HtmlGenerator.GenerateRowLabels(area))
        Next
        Parent.Controls.Add(RowLabelsContainerLeft)
    End Sub

    Private Sub AddScreen(ByVal Parent As System.Web.UI.HtmlControls.HtmlControl)
        Parent.Controls.Add(HtmlGenerator.GenerateScreen())
    End Sub

    Private Sub AddTheatre(ByVal Parent As System.Web.UI.HtmlControls.HtmlControl)
        ' The viewport wraps the area container and, when present, the row-label columns. The area
        ' container holds the label and body of each area.
        Dim viewport As System.Web.UI.HtmlControls.HtmlGenericControl = HtmlGenerator.GenerateViewPort()
        Dim areaContainer As System.Web.UI.HtmlControls.HtmlGenericControl = HtmlGenerator.GenerateAreaContainer()

        ' Areas are added in model order. Those of type AreaWithSize get no separate label; every
        ' area gets its body.
        For Each area As visSeatingData.Area In SeatDataModel.Areas
            If Not TypeOf (area) Is visSeatingData.AreaWithSize Then
                AddAreaLabel(areaContainer, area)
            End If
            AddArea(areaContainer, area)
        Next


        ' Row labels need the bounded theatre layout and IncludeRowDescription. The same test runs
        ' before and after the area container, giving the child order left labels, areas, right
        ' labels.
        If IncludeRowDescription = True AndAlso TypeOf SeatDataModel Is visSeatingData.TheatreWithBounds Then
            AddLeftRowLabels(viewport) 'left container
        End If
        viewport.Controls.Add(areaContainer)
        If IncludeRowDescription = True AndAlso TypeOf SeatDataModel Is visSeatingData.TheatreWithBounds Then
            AddRightRowLabels(viewport)  'right container
        End If
        Parent.Controls.Add(viewport)
    End Sub

    Private Sub AddArea(ByVal Parent As System.Web.UI.HtmlControls.HtmlControl, ByVal Area As visSeatingData.Area)
        Parent.Controls.Add(HtmlGenerator.GenerateArea(Area))
    End Sub

    Private Sub AddAreaLabel(ByVal Parent As System.Web.UI.HtmlControls.HtmlControl, ByVal Area As visSeatingData.Area)
        Parent.Controls.Add(HtmlGenerator.GenerateAreaLabel(Area))
    End Sub

    Private Sub AddValidationPopupControl()
        ' Appended last, after the theatre container, so the popup table follows the seat map in
        ' the markup.
        Dim popup As HtmlTable = HtmlGenerator.GenerateValidationPopup()
        Me.Controls.Add(popup)
    End Sub

    Private Sub InjectJsonToPage()
        ' Every value is emitted as a global var assignment inside a single script block. Object
        ' values go through JavaScriptSerializer, so they become JSON literals.
        Dim js As New JavaScriptSerializer
        Dim sb As New StringBuilder

        sb.AppendLine("<script type=""text/javascript"">")
        sb.AppendFormat("var m_theatre = {0};{1}", js.Serialize(SeatDataModel), Environment.NewLine)
        sb.AppendFormat("var m_selectedSeats = {0};{1}", js.Serialize(GetSelectedSeatsData()), Environment.NewLine)
        ' The enum name is lowercased and placed in single quotes, yielding a JavaScript string
        ' such as 'sequential'.
        sb.AppendFormat("var m_selectionMode = '{0}';{1}", Me.SeatMovementType.ToString().ToLower(), Environment.NewLine)
        sb.AppendFormat("var m_validationRules = {0};{1}", js.Serialize(GetValidationRules()), Environment.NewLine)
        ' Serializing the Boolean gives the JavaScript literal true or false.
        sb.AppendFormat("var m_sofaSeatingEnabled = {0};{1}", js.Serialize(Me.CinemaSofaEnabled = YesOrNo.Y), Environment.NewLine)
        ' Looked up through the stored ID rather than hard-coded. With static client IDs this
        ' resolves to "SelectedSeatsHiddenField".
        sb.AppendFormat("var m_hiddenFieldId = ""{0}"";{1}", Me.FindControl(Me.HiddenFieldId).ClientID, Environment.NewLine)
        ' Tells client script whether the model is the bounded layout type, the same test that
        ' controls row labels in AddTheatre.
        sb.AppendFormat("var m_isLayout = {0};{1}", If(TypeOf Me.SeatDataModel Is visSeatingData.TheatreWithBounds, "true", "false"), Environment.NewLine)
        sb.AppendFormat("var m_isSeatFirst = {0};{1}", If(SeatFirstOrder, "true", "false"), Environment.NewLine)
        sb.AppendFormat("var m_seatsToAllocate = {0};{1}", MaxTickets, Environment.NewLine)
        ' A null AreaCategoryNames is swapped for an empty dictionary, so the variable is always
        ' an object and never null.
        sb.AppendFormat("var m_areaCategoryNames = {0};{1}", js.Serialize(If(AreaCategoryNames, New Dictionary(Of String, String))), Environment.NewLine)

        sb.AppendLine("</script>")
        ' ASP.NET keeps one startup script per type and key on a page. Every instance of this
        ' control therefore shares the "JavascriptVariables" registration.
        Me.Page.ClientScript.RegisterStartupScript(Me.GetType, "JavascriptVariables", sb.ToString)
    End Sub

    ''' <summary>
    ''' A key's presence tells client script that a rule or mode is active, and its value is the
    ''' message to show. With every Boolean False and sofa mode Y, the result has 15 keys: the three
    ''' single-seat gap rules, SpecialSeatsIgnoreLogic, MustFillSofa, and the ten always-present
    ''' message entries. Each key is a distinct literal, so Add never meets a duplicate.
    ''' </summary>
    Private Function GetValidationRules() As Dictionary(Of String, String)
        Dim validationRules As New Dictionary(Of String, String)
        If Not Me.AllowSingleSeatBetweenSeats Then
            validationRules.Add("SingleSeatBetweenSeats", Me.AllowSingleSeatBetweenSeatsMsg)
        End If
        If Not Me.AllowSingleSeatGapFromAisle Then
            validationRules.Add("SingleSeatGapFromAisle", Me.AllowSingleSeatGapFromAisleMsg)
        End If
        If Not Me.AllowSingleSeatGapFromSoldSeats Then
            validationRules.Add("SingleSeatGapFromSoldSeats", Me.AllowSingleSeatGapFromSoldSeatsMsg)
        End If
        If Not Me.SpecialSeatsFollowLogic Then
            ' For these flag-only entries the value repeats the key; only the key's presence
            ' matters.
            validationRules.Add("SpecialSeatsIgnoreLogic", "SpecialSeatsIgnoreLogic")
        End If
        If Me.CinemaSofaEnabled <> YesOrNo.Y Then
            ' Added when sofa mode is N, so this key's presence means sofa handling is off.
            validationRules.Add("CinemaSofaEnabled", "CinemaSofaEnabled")
        End If
        If Me.AllowWheelchairSeatPurchase Then
            validationRules.Add("AllowWheelchairSeatPurchase", "AllowWheelchairSeatPurchase")
        End If
        If Me.RequireWheelchairToPurchaseCompanionSeat Then
            ' Requiring a wheelchair seat for a companion seat also sends the message for
            ' companion seats removed together with a wheelchair seat.
            validationRules.Add("RequireWheelchairToPurchaseCompanionSeat", Me.RequireWheelchairToPurchaseCompanionSeatMsg)
            validationRules.Add("WarnCompanionSeatsRemovedWithWheelchair", Me.WarnCompanionSeatsRemovedWithWheelchairMsg)
        End If
        If Me.CreateLegacyCompanionSeats Then
            validationRules.Add("CreateLegacyCompanionSeats", Me.CreateLegacyCompanionSeats)
        End If
        If Me.WarnCompanionSeatWithoutWheelchairSeat Then
            validationRules.Add("WarnCompanionSeatWithoutWheelchairSeat", Me.WarnCompanionSeatWithoutWheelchairSeatMsg)
        End If
        If Not Me.AllowPartSelectionUnusedSofas Then
            ' Whether unused sofas must be filled is driven by AllowPartSelectionUnusedSofas;
            ' AllowPartSelectionUsedSofas goes to the generator instead.
            validationRules.Add("MustFillSofa", Me.PartiallySelectedSofaMsg)
        End If

        ' These entries are sent every time. A message property left unset is serialized as null.
        validationRules.Add("AllSeatsInOrderMustBeSelected", Me.MsgIncorrectNumOfSeatsSelected)
        validationRules.Add("ValidationMultipleNumberOfSeats", Me.ValidationMultipleNumberOfSeats)
        validationRules.Add("AllSeatsAllocated", Me.AllSeatsAllocatedMsg)
        validationRules.Add("InvalidSeatSelected", Me.InvalidSeatSelectedMsg)
        validationRules.Add("InvalidAreaSelected", Me.InvalidAreaSelectedMsg)
        validationRules.Add("WheelChairSelected", Me.WheelChairSelected)
        validationRules.Add("UnallocatedAreaSelected", Me.UnallocatedAreaSelected)
        validationRules.Add("SinglePartiallyFilledSofa", Me.SinglePartiallyFilledSofa)
        validationRules.Add("ChangeAreaSpecific", Me.ChangeAreaSpecific)
        validationRules.Add("ChangeAreaGeneric", Me.ChangeAreaGeneric)
        Return validationRules
    End Function

    Private Function GetSelectedSeatsData() As Object
        ' The query is deferred and runs when InjectJsonToPage serializes it. It keeps only
        ' categories whose SeatsToAllocate is nonzero, so those zeroed by InitDataModel are left
        ' out. For example, category "A" with one seat selected at row 3, column 5 of area 1
        ' serializes as
        ' [{"AreaCategoryCode":"A","Seats":[{"RowIndex":3,"ColumnIndex":5,"AreaNumber":1}]}].
        Return From kv In Me.SeatDataModel.AreaCategories Where kv.Value.SeatsToAllocate <> 0 Select New With {Key .AreaCategoryCode = kv.Key, Key .Seats = From s In kv.Value.SelectedSeats Select s.RowIndex, s.ColumnIndex, s.Area.AreaNumber}
    End Function

End Class
