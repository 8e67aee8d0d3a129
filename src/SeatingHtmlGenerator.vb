Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports ASPWebControls = System.Web.UI.WebControls
Imports System.Math
Imports System.Web.Script.Serialization
Imports SeatingData = braraTor.visSeatingData

Public Class SeatingHtmlGenerator

    Private Const DEFAULT_IMAGE_SIZE = 28
    Private Const HIDDEN_FIELD_NAME As String = "SelectedSeatsHiddenField"
    Private Const IeSixBuffer As Integer = 10 'ie6 (default border and padding style result in about 10 pixel discrepancy

    Public Property UseAlternateLanguage As Boolean
    Public Property ShowHouseSeats As Boolean
    Public Property AllowPartSelectionUsedSofas As Boolean
    Public Property ShowWheelchairSeats As Boolean
    Public Property IncludeRowDescription As Boolean
    Public Property ShowPlaceholderSeats As Boolean
    Public Property ShowPlaceHolderSeatsStatus As Boolean
    Public Property IncludeSeatNames As Boolean
    Public Property CinemaSofaEnabled As Boolean
    Public Property RowDescriptionWidth As Integer = DEFAULT_IMAGE_SIZE
    Public Property ImageStore As String = String.Empty
    Public Property ImageFormat As String = String.Empty
    Public Property ControlWidth As ASPWebControls.Unit

    Private _SeatDataModel As SeatingData.Theatre
#Region "Method ---> SeatingHtmlGenerator.get SeatDataModel()"
    ''' <summary>
    ''' Gets the SeatDataModel property
    ''' and if it has not been instantiated generates
    ''' an exception
    ''' </summary>
    ''' <remarks></remarks>
#End Region '"Method ---> SeatingHtmlGenerator.get SeatDataModel()"
    Private Property SeatDataModel As SeatingData.Theatre
        Get
            ' The constructor accepts Nothing, so the failure only comes on first use of the
            ' model.
            If _SeatDataModel Is Nothing Then
                Throw New Exception("The SeatDataModel must be instantiated")
            End If
            Return _SeatDataModel
        End Get
        Set
            _SeatDataModel = Value
        End Set
    End Property

    Private m_theatreSize As Size?
    Private ReadOnly Property TheatreSize() As Size
        Get
            ' The size is worked out once and cached. SeatImageSizes and ControlWidth must be set
            ' before the first call that reads TheatreSize, because changing them later does not
            ' resize the theatre.
            If Not m_theatreSize.HasValue Then
                m_theatreSize = CalculateTheatreSize()
            End If
            Return m_theatreSize
        End Get
    End Property

    Private m_seatImageSizes As List(Of Integer)
    Public Property SeatImageSizes() As List(Of Integer)
        Get
            Return m_seatImageSizes
        End Get
        Set(ByVal value As List(Of Integer))
            ' The list is sorted in place and then reversed, so the caller's own list ends up
            ' largest first. GetImageSizeForArea depends on this order: its loop takes the first
            ' size that fits, and its fallback takes the last one, which is the smallest. Passing
            ' Nothing throws here.
            value.Sort()
            value.Reverse()
            m_seatImageSizes = value
        End Set
    End Property


    Private ReadOnly Property IsLayoutData() As Boolean
        Get
            Return TypeOf SeatDataModel Is SeatingData.TheatreWithBounds
        End Get
    End Property

    Public Sub New(ByVal SeatDataModel As SeatingData.Theatre)
        Me.SeatDataModel = SeatDataModel
    End Sub

    Public Function GetTheatreContainer() As HtmlGenericControl
        Return New HtmlGenericControl("div")
    End Function

#Region "Method ----> SeatingHtmlGenerator.GenerateHiddenField()"
    ''' <summary>
    ''' This function generates an <see cref="ASPWebControls.HiddenField">ASPWebControls.HiddenField</see>
    ''' </summary>
    ''' <returns>Returns the <see cref="ASPWebControls.HiddenField">ASPWebControls.HiddenField</see> object</returns>
#End Region '"Method ----> SeatingHtmlGenerator.GenerateHiddenField()"
    Public Function GenerateHiddenField() As ASPWebControls.HiddenField
        Dim hiddenFieldControl As New ASPWebControls.HiddenField
        ' The ID is fixed, so only one of these fields fits in a single naming container.
        hiddenFieldControl.ID = HIDDEN_FIELD_NAME
        Return hiddenFieldControl
    End Function


#Region "Method ---> GenerateRowLabels()"
    ''' <summary>
    ''' Builds a seat table header in HTML
    ''' where the row labels are the only columns in the table
    ''' </summary>
    ''' <param name="Area">The Area to generate rows for</param>
    ''' <returns>HtmlTable</returns>
    ''' <remarks>Legend Tag Purpose is to distinguish the type
    ''' of theatre layout the user has selected.</remarks>
#End Region '"Method ---> GenerateRowLabels()"
    Public Function GenerateRowLabels(ByVal Area As SeatingData.Area) As HtmlTable
        Dim rowTable As New HtmlTable
        rowTable.Style("position") = "absolute"
        rowTable.CellPadding = 0
        rowTable.CellSpacing = 0
        rowTable.Style("top") = GetAreaTopPosition(Area) & "%"
        ' This needs layout data. The cast to AreaWithSize throws for a plain Area, and the model
        ' is cast to TheatreWithBounds below.
        rowTable.Style("height") = GetAreaHeight(CType(Area, SeatingData.AreaWithSize)) & "%"
        For rowCounter As Integer = Area.Rows.Count - 1 To 0 Step -1
            Dim aRow As New HtmlTableRow
            Dim cell As New HtmlTableCell()
            'this is code that is precomputed
            Dim theatre As SeatingData.TheatreWithBounds = SeatDataModel
            Dim rowHeight As Double = Math.Round(CType(Area, SeatingData.AreaWithSize).Height / Area.RowCount, 4)
            Dim TopPosition As Double = Area.Top + rowCounter * rowHeight
            Dim BottomPosition As Double = TopPosition + rowHeight

            ' This is the same clipping test as in GenerateArea, so a row cut off below
            ' BoundaryTop gets no row here either, and one that crosses it is shortened alike.
            If TopPosition < theatre.BoundaryTop Then
                If BottomPosition <= theatre.BoundaryTop Then
                    Continue For
                End If
                aRow.Style("height") = Math.Round(GetImageSizeForArea(Area) * (BottomPosition - theatre.BoundaryTop) / rowHeight, 4) & "px"
            End If
            If Area.Rows(rowCounter).PhysicalName = String.Empty Then
                'does not contain a row label, but needs to take up the right amount of space
                cell.InnerHtml = "&nbsp;"
            Else
                cell.Style("background-color") = "white"
                cell.InnerText = Area.Rows(rowCounter).PhysicalName

            End If
            aRow.Controls.Add(cell)
            rowTable.Controls.Add(aRow)
        Next
        Return rowTable
    End Function


#Region "Method ----> SeatingHtmlGenerator.GenerateScreen()"
    ''' <summary>
    ''' Generate a screen control that represents how the screen
    ''' in the stadium or theatre should be displayed
    ''' </summary>
    ''' <returns>Returns the generated screen control</returns>
#End Region '"Method ----> SeatingHtmlGenerator.GenerateScreen()"
    Public Function GenerateScreen() As HtmlControl
        Dim screenContainer As New HtmlGenericControl("div")
        Dim screenImage As New HtmlImage()
        screenContainer.Attributes("class") = "Seating-Screen"
        screenImage.Src = ImageStore & "SeatScreen.png"
        If IsLayoutData Then
            Dim theater As SeatingData.TheatreWithBounds = CType(SeatDataModel, SeatingData.TheatreWithBounds)
            screenContainer.Style("width") = TheatreSize.Width & "px"
            ' The screen width is a percentage of the bounded theatre width. The left offset is
            ' taken from BoundaryRight, like the areas.
            screenImage.Style("width") = Math.Round(theater.ScreenWidth / (theater.BoundaryRight - theater.BoundaryLeft) * 100, 4) & "%"
            screenImage.Style("position") = "absolute"
            Dim ScreenStart As Decimal = theater.ScreenStart
            Dim ScreenWidth As Decimal = theater.ScreenWidth
            screenImage.Style("left") = Math.Round(CType(((theater.BoundaryRight - ScreenStart - ScreenWidth) / (theater.BoundaryRight - theater.BoundaryLeft) * TheatreSize.Width), Decimal), 2) & "px"
        Else
            screenContainer.Style("width") = ControlWidth.ToString
            screenImage.Style("width") = "100%"
        End If
        screenContainer.Controls.Add(screenImage)

        Return screenContainer
    End Function


    Public Function GenerateValidationPopup() As HtmlTable
        Dim validationPopup As New HtmlTable
        Dim cell As New HtmlTableCell
        Dim row As New HtmlTableRow

        validationPopup.Attributes.Add("class", "Seating-Popup")
        validationPopup.CellPadding = 0
        validationPopup.CellSpacing = 0
        cell.Attributes.Add("class", "Seating-PopupMessage")

        row.Cells.Add(cell)
        validationPopup.Rows.Add(row)
        Return validationPopup
    End Function

#Region "Method ----> SeatingHtmlGenerator.GenerateAreaLabel()"
    ''' <summary>
    ''' This function will generate a <see cref="HtmlGenericControl">HtmlGenericControl</see> Object
    ''' which will contain the Area Label
    ''' </summary>
    ''' <param name="Area">An <see cref="SeatingData.Area">Area</see> </param>
    ''' <returns>An unitialized <see cref="HtmlGenericControl">HtmlGenericControl</see> object
    ''' </returns>
#End Region '"Method ----> SeatingHtmlGenerator.GenerateAreaLabel()"
    Public Function GenerateAreaLabel(ByVal Area As SeatingData.Area) As HtmlGenericControl
        Dim areaName As New HtmlGenericControl
        areaName.Attributes("class") = "Screen-AreaName"
        If UseAlternateLanguage Then
            areaName.InnerText = Area.AreaDescriptionAlt
        Else
            areaName.InnerText = Area.AreaDescription
        End If
        Return areaName
    End Function

    Public Function GenerateViewPort() As HtmlGenericControl
        Dim container As New HtmlGenericControl("div")
        If IsLayoutData Then
            container.Attributes("class") = "Seating-Container"
            If IncludeRowDescription Then
                ' This leaves room for a row label column on each side plus IeSixBuffer. Example:
                ' 1120 + 2 * 28 + 10 = 1186 px.
                container.Style("width") = (TheatreSize.Width + (2 * RowDescriptionWidth) + IeSixBuffer) & "px"
            Else
                container.Style("width") = TheatreSize.Width & "px"
            End If
            container.Style("height") = TheatreSize.Height & "px"
        End If

        Return container
    End Function

    Public Function GenerateAreaContainer() As HtmlGenericControl
        Dim AreaContainer As New HtmlGenericControl("div")
        AreaContainer.Attributes("class") = "Seating-Theatre"
        If IsLayoutData Then
            AreaContainer.Style("width") = TheatreSize.Width & "px"
            AreaContainer.Style("height") = TheatreSize.Height & "px"
            ' This attribute holds only the height.
            AreaContainer.Attributes("data-originalsize") = TheatreSize.Height
        Else
            AreaContainer.Style("text-align") = "center"
        End If
        Return AreaContainer
    End Function


#Region "Method ----> SeatingHtmlGenerator.GenerateArea()"
    ''' <summary>
    ''' This function will generate a <see cref="HtmlTable">HtmlTable</see> from
    ''' an <see cref="SeatingData.Area">Area</see>
    ''' </summary>
    ''' <param name="Area">An <see cref="SeatingData.Area">Area</see></param>
    ''' <returns>The <see cref="HtmlTable">HtmlTable</see> to be appended to 
    ''' the document
    ''' </returns>
#End Region '"Method ----> SeatingHtmlGenerator.GenerateArea()"
    Public Function GenerateArea(ByVal Area As SeatingData.Area) As HtmlTable
        Dim areaTable As New HtmlTable
        Dim imageSize As Integer = GetImageSizeForArea(Area)

        ' AreaNumber is used as the table ID, so area numbers must be unique to give unique IDs.
        areaTable.ID = Area.AreaNumber
        areaTable.Attributes("class") = "Seating-Area"

        If Area.AreaCategory.SeatsToAllocate = 0 AndAlso ShowPlaceHolderSeatsStatus Then
            areaTable.Attributes("class") &= " other-area"
        End If

        areaTable.Attributes("data-area-number") = Area.AreaNumber
        areaTable.CellSpacing = 0
        areaTable.CellPadding = 0

        If IsLayoutData Then
            areaTable.Style("left") = GetAreaLeftPosition(Area) & "%"
            areaTable.Style("top") = GetAreaTopPosition(Area) & "%"
            areaTable.Style("width") = GetAreaWidth(CType(Area, SeatingData.AreaWithSize)) & "%"
            areaTable.Style("height") = GetAreaHeight(CType(Area, SeatingData.AreaWithSize)) & "%"
            areaTable.Style("table-layout") = "fixed"
        Else
            areaTable.Style("position") = "relative"
        End If

        ' Rows are drawn from the highest index down, so row 0 ends up at the bottom, which
        ' matches the bottom-up Top coordinate.
        For rowIndex As Integer = Area.RowCount - 1 To 0 Step -1
            Dim row As New HtmlTableRow
            Dim rowHeight As Double = imageSize
            If IsLayoutData Then
                'precomputed code:
                Dim theatre As SeatingData.TheatreWithBounds = SeatDataModel
                Dim rowHeightBase As Double = Math.Round(CType(Area, SeatingData.AreaWithSize).Height / Area.RowCount, 4)
                Dim TopPosition As Double = Area.Top + rowIndex * rowHeightBase
                Dim BottomPosition As Double = TopPosition + rowHeightBase
                ' A row that lies wholly below BoundaryTop is dropped, and one that crosses it is
                ' shortened. Example: image size 28, row height 5 and Top 8 put row 0 at 8 to 13,
                ' so with BoundaryTop 10 the row is 28 * 3 / 5 = 16.8 px tall. GenerateRowLabels
                ' uses the same test and must stay in step with this one so the labels line up.
                If TopPosition < theatre.BoundaryTop Then
                    If BottomPosition <= theatre.BoundaryTop Then
                        Continue For
                    Else
                        rowHeight = Math.Round(imageSize * (BottomPosition - theatre.BoundaryTop) / rowHeightBase, 4)
                        row.Style("height") = rowHeight & "px"
                    End If
                End If
            End If
            areaTable.Rows.Add(row)
            ' Row labels go in a cell at both ends of the row, and only without layout data.
            If IncludeRowDescription AndAlso Not IsLayoutData Then
                Dim cell As New HtmlTableCell
                cell.Style("min-width") = imageSize & "px"
                cell.Attributes("class") = "Seating-RowLabel"
                cell.InnerText = Area.Rows(rowIndex).PhysicalName
                row.Cells.Add(cell)
            End If

            For columnsIndex As Integer = Area.ColumnCount - 1 To 0 Step -1
                Dim cell As New HtmlTableCell

                ' The cell is added before any check, so even an empty or hidden seat keeps its
                ' column and the columns stay aligned.
                row.Cells.Add(cell)
                Dim seat As SeatingData.Seat = Area.Seats(rowIndex, columnsIndex)
                If seat Is Nothing Then
                    ' Placeholders still need to be identifiable by their columns
                    ' without the column, moving the columns on the mouseover would select more than necesarry

                    ' Get the width of the seat
                    ' Then remove from view if slice isn't showing
                    Dim seatWidth As Double = imageSize
                    If IsLayoutData Then
                        'held for precomputing
                        Dim area_ As SeatingData.AreaWithSize = CType(Area, SeatingData.AreaWithSize)
                        Dim theater As SeatingData.TheatreWithBounds = SeatDataModel
                        Dim seatWidthBase As Double = Math.Round(area_.Width / area_.ColumnCount, 4)
                        Dim LeftPosition As Double = area_.Left + columnsIndex * seatWidthBase
                        Dim RightPosition As Double = LeftPosition + seatWidthBase
                        ' Cells for empty positions that stick out past a side bound are narrowed,
                        ' or given zero width when they lie wholly outside. Example: image size 28
                        ' and column width 4 put a position at 8 to 12, so with BoundaryLeft 10
                        ' its cell is 28 * 2 / 4 = 14 px wide.
                        If LeftPosition < theater.BoundaryLeft Then
                            If RightPosition <= theater.BoundaryLeft Then
                                seatWidth = 0
                            Else
                                seatWidth = Math.Round(imageSize * (RightPosition - theater.BoundaryLeft) / seatWidthBase, 4)
                            End If
                            cell.Style("width") = seatWidth & "px"
                        ElseIf RightPosition > theater.BoundaryRight Then
                            If LeftPosition >= theater.BoundaryRight Then
                                seatWidth = 0
                            Else
                                seatWidth = Math.Round(imageSize * (theater.BoundaryRight - LeftPosition) / seatWidthBase, 4)
                            End If
                            cell.Style("width") = seatWidth & "px"
                        End If
                    Else
                        cell.Style("height") = seatWidth & "px"
                        cell.Style("width") = seatWidth & "px"
                    End If
                Else
                    If Not IsLayoutData Then
                        cell.Style("height") = imageSize & "px"
                        cell.Style("width") = imageSize & "px"
                    End If
                    ' The cell stays in the row but is left empty, so the column is kept.
                    If seat.Status = SeatingData.SeatStatus.Placeholder And Me.ShowPlaceholderSeats = False Then
                        Continue For
                    End If
                    ' Order matters here. GenerateSeatImage rewrites Seat.Status while it builds
                    ' the image path, so the name is built from the status as it was before that
                    ' rewrite. The placeholder test above only sees a status set by the model or
                    ' by an earlier render.
                    cell.Controls.Add(GenerateSeatName(seat, imageSize))
                    cell.Controls.Add(GenerateSeatImage(seat))
                End If

            Next
            If IncludeRowDescription AndAlso Not IsLayoutData Then
                Dim cell As New HtmlTableCell
                cell.Style("min-width") = imageSize & "px"
                cell.Attributes("class") = "Seating-RowLabel"
                cell.InnerText = Area.Rows(rowIndex).PhysicalName
                row.Cells.Add(cell)
            End If

        Next
        Return areaTable


    End Function

#Region "Method ----> SeatingHtmlGenerator.GetImageSizeForArea"
    ''' <summary>
    ''' Find the largest image size that can fit into the width of the control
    ''' </summary>
    ''' <param name="Area">Area group to find the best image size for</param>
    ''' <returns>The largest image size to fit in the control width</returns>
    ''' <remarks></remarks>
#End Region '"Method ----> SeatingHtmlGenerator.GetImageSizeForArea"
    Private Function GetImageSizeForArea(ByVal Area As SeatingData.Area) As Integer
        ' Integer.MaxValue marks that no size has been chosen yet. Without layout data the loop is
        ' skipped and the smallest size is always used. An empty SeatImageSizes makes the fallback
        ' index -1, which throws.
        Dim imageSize As Integer = Integer.MaxValue
        If IsLayoutData Then
            Dim theater As SeatingData.TheatreWithBounds = SeatDataModel
            For Each size_ As Integer In SeatImageSizes
                ' This is the width the whole bounded theatre would need if this area used this
                ' size. Example: 20 columns, size 28, bounds 10 to 90 and area width 40 give 20 *
                ' 28 * 80 / 40 = 1120, which does not fit a 1000 px control. Size 24 gives 960 and
                ' is taken.
                If ((Area.ColumnCount * size_ * (theater.BoundaryRight - theater.BoundaryLeft)) / CType(Area, SeatingData.AreaWithSize).Width <= ControlWidth.Value) Then
                    imageSize = size_
                    Exit For
                End If
            Next
        End If
        If imageSize = Integer.MaxValue Then
            imageSize = SeatImageSizes(SeatImageSizes.Count - 1)
        End If
        Return imageSize
    End Function

    Private Function GetAreaTopPosition(ByVal Area As SeatingData.Area) As Double
        If IsLayoutData Then
            ' Area coordinates count upward from the bottom, and the visible range runs from
            ' BoundaryTop to 100. Example: Top 20, Height 30 and BoundaryTop 10 give 100 - (50 -
            ' 10) / 90 * 100 = 55.5556 percent from the top. Without layout data this returns 0.
            Return Round(100 - ((Area.Top + CType(Area, SeatingData.AreaWithSize).Height - CSng(CType(SeatDataModel, SeatingData.TheatreWithBounds).BoundaryTop)) / CSng(100 - CType(SeatDataModel, SeatingData.TheatreWithBounds).BoundaryTop) * 100), 4)
        End If
    End Function

    Private Function GetAreaLeftPosition(ByVal Area As SeatingData.Area) As Single
        If IsLayoutData Then
            Dim theatreWidth As Double = Math.Abs(CType(SeatDataModel, SeatingData.TheatreWithBounds).BoundaryRight - CType(SeatDataModel, SeatingData.TheatreWithBounds).BoundaryLeft)
            ' The position is measured from BoundaryRight, so the layout is mirrored left to
            ' right, which matches the columns being drawn from the highest index down. Example:
            ' bounds 10 to 90, Left 20 and Width 30 give (90 - 20 - 30) / 80 * 100 = 50 percent.
            ' Without layout data this returns 0.
            Return Math.Round(((CSng(CType(SeatDataModel, SeatingData.TheatreWithBounds).BoundaryRight) - Area.Left - CType(Area, SeatingData.AreaWithSize).Width) / theatreWidth * 100), 4)
        End If
    End Function


    Private Function GetSeatImageSource(ByVal Seat As SeatingData.Seat) As String
        Dim seatStyle As SeatingData.SeatStyle
        Dim imageSource As String, imageSize As String, imageCode As String, imageName As String = String.Empty
        imageSize = GetImageSizeForArea(Seat.Area).ToString()

        ' Areas that are not allocated seating, or that allocate no seats while placeholder status
        ' is hidden, draw every seat as unavailable.
        If Not Seat.Area.IsAllocatedSeating OrElse (Seat.Area.AreaCategory.SeatsToAllocate = 0 AndAlso Not ShowPlaceHolderSeatsStatus) Then
            imageCode = "unavailable"
            ' Seat.Status is changed on the model itself, so the seat stays Placeholder for later
            ' reads and renders. OriginalSeatStatus is left alone.
            Seat.Status = SeatingData.SeatStatus.Placeholder
        Else
            Select Case Seat.Status
                Case SeatingData.SeatStatus.Available
                    imageName = "available"
                    imageCode = "standard"
                Case SeatingData.SeatStatus.Sold
                    imageCode = "sold"
                Case SeatingData.SeatStatus.House
                    If ShowHouseSeats Then
                        imageCode = "house"
                        imageName = "available"
                    Else
                        imageCode = "sold"
                    End If
                Case SeatingData.SeatStatus.Wheelchair
                    If ShowWheelchairSeats Then
                        imageCode = "wheelchair"
                        imageName = "available"
                    Else
                        imageCode = "sold"
                        Seat.Status = SeatingData.SeatStatus.Sold
                    End If
                Case SeatingData.SeatStatus.Companion
                    If ShowWheelchairSeats Then
                        imageCode = "companion"
                        imageName = "available"
                    Else
                        imageCode = "sold"
                        Seat.Status = SeatingData.SeatStatus.Sold
                    End If
                Case SeatingData.SeatStatus.Select
                    imageCode = If(Seat.IsWheelchair, "wheelchair", "standard")
                    imageName = "selected"
                Case SeatingData.SeatStatus.Unavailable
                    imageName = "unavailable"
                Case SeatingData.SeatStatus.Placeholder
                    If ShowPlaceholderSeats Then
                        imageName = "unavailable"
                    End If
            End Select
        End If

        If CinemaSofaEnabled Then
            seatStyle = GetSeatStyle(Seat)

            ' Only seats that are still Available at this point are checked, after the status
            ' switch above. A seat already set to Sold earlier in the same render, such as a
            ' hidden wheelchair seat, counts as sold for its sofa. The non-short-circuit And is
            ' harmless because SeatInPartiallySoldSofa returns False for a seat with no group.
            If Seat.Status = SeatingData.SeatStatus.Available And Not AllowPartSelectionUsedSofas Then
                If Seat.IsSofaSeat And SeatInPartiallySoldSofa(Seat) Then
                    imageCode = "sold"
                    imageName = ""
                    Seat.Status = SeatingData.SeatStatus.Sold
                End If
            End If
            Select Case seatStyle
                Case SeatingData.SeatStyle.left
                    imageSource &= "_sofa_left"
                Case SeatingData.SeatStyle.Mid
                    imageSource &= "_sofa_mid"
                Case SeatingData.SeatStyle.right
                    imageSource &= "_sofa_right"
            End Select
        End If


        ' Example: ImageStore "img/", size 28, code "standard", suffix "_sofa_left", name
        ' "available" and ImageFormat "png" give "img/28/standard_sofa_left_available.png".
        ' ImageStore needs its trailing separator, and ImageFormat is given without the dot. An
        ' empty name drops the underscore.
        Return ImageStore & imageSize & "/" & imageCode & imageSource & If(String.IsNullOrWhiteSpace(imageName), "", "_" & imageName) & "." & ImageFormat
    End Function

    Private Function SeatInPartiallySoldSofa(ByVal Seat As SeatingData.Seat) As Boolean
        'only checks if the sofa is touched.
        If Seat.Group Is Nothing Then
            Return False
        End If
        For Each checkSeat As SeatingData.Seat In Seat.Group
            If checkSeat.Status = SeatingData.SeatStatus.Sold Then
                Return True
            End If
        Next
        Return False
    End Function

#Region "Method ----> SeatingHtmlGenerator.GenerateSeatName()"
    ''' <summary>
    ''' This function will generate the seat name for the string
    ''' </summary>
    ''' <param name="Seat">Seat to generate a name for</param>
    ''' <returns>Will return the hmtl p tag name of the seat</returns>
#End Region '"Method ----> SeatingHtmlGenerator.GenerateSeatName()"
    Private Function GenerateSeatName(ByVal Seat As SeatingData.Seat, ByVal ImageSize As Integer)
        Dim seatName As New HtmlGenericControl("p")
        ' Names are blanked for seats that were originally Wheelchair and are not Sold while
        ' wheelchair seats are shown. Every other seat shows Seat.Id when IncludeSeatNames is set.
        If IncludeSeatNames _
            And Not (Seat.OriginalSeatStatus = SeatingData.SeatStatus.Wheelchair _
                     And Seat.Status <> SeatingData.SeatStatus.Sold _
                     And ShowWheelchairSeats) Then
            seatName.InnerText = Seat.Id
        Else
            seatName.InnerHtml = "&nbsp;"
            seatName.Attributes.Add("unselectable", "on")
            seatName.Attributes.Add("class", "unselectable")
        End If
        If Not IsLayoutData Then
            seatName.Style("width") = ImageSize & "px"
            seatName.Style("line-height") = ImageSize & "px"
        End If
        Return seatName

    End Function
#Region "Method ----> SeatingHtmlGenerator.GenerateSeatImage()"
    ''' <summary>
    ''' This function will generate a seat image based on seat properties
    ''' </summary>
    ''' <param name="Seat">Seat to generate an image for</param>
    ''' <returns>The img control for the seat object</returns>
#End Region '"Method ----> SeatingHtmlGenerator.GenerateSeatImage()"
    Private Function GenerateSeatImage(ByVal Seat As SeatingData.Seat) As HtmlImage

        Dim seatImage As New HtmlImage

        If Not IncludeSeatNames Then
            seatImage.Attributes.Add("class", "unselectable")
        End If
        seatImage.Src = GetSeatImageSource(Seat)
        If Seat IsNot Nothing Then
            seatImage.Attributes("data-row") = Seat.RowIndex
            seatImage.Attributes("data-col") = Seat.ColumnIndex
            seatImage.Attributes("data-name") = Seat.Area.Rows(Seat.RowIndex).PhysicalName
            ' data-type uses OriginalSeatStatus, so it keeps the model's type even when Status was
            ' rewritten while the source was built.
            seatImage.Attributes("data-type") = Seat.OriginalSeatStatus.ToString
        End If
        Return seatImage
    End Function

#Region "Method ----> GetSeatStyle()"
    ''' <summary>
    ''' This method will dermine if a seat is part of a double or tripple seat
    ''' and then return the relative position of the seat
    ''' </summary>
    ''' <param name="Seat">Seat property</param>
    ''' <returns>The seat style identifying where the seat is relative to its siblings</returns>
#End Region '"Method ----> GetSeatStyle()"
    Private Function GetSeatStyle(ByVal Seat As SeatingData.Seat) As SeatingData.SeatStyle
        If Seat.Group IsNot Nothing Then
            Return GetSofaPosition(Seat)
        End If
        Return SeatingData.SeatStyle.Single
    End Function


    Private Function GetSofaPosition(ByVal Seat As SeatingData.Seat) As SeatingData.SeatStyle
        'SOF_IND          char                 No    1
        'This column identifies where a seat appears in relation to other seats associated with the same seating group. The following values are used:
        'M – Single, or first seat in a tandem group
        'F – Tandem rear, or last seat in a tandem group
        'S – Side by side, or first seat in a side by side group
        'E – Side by side, or last seat in a side by side group
        'N – Each seat in the side by side group, the last seat in a tandem group, Non-grouped seat to a seat grouped side by side.  
        'Q – first seat in a group of side by side seats that also has seats in tandem
        'R – last seat in a group of side by side seats that also has seats in tandem
        'P – Each seat in the side by side group, the last seat in a group of side by side seats that also has seats in tandem
        'H – All other seats in a tandem group that do not fall under the above criteria.
        'I - All other seats in a side by side group that do not fall under the above criteria.
        'J – All other seats in a tandem group that do not fall under the above criteria.
        'K – All other seats in a side by side group that do not fall under the above criteria.
        'L – All other seats in a group of side by side seats that also has seats in tandem
        '-1 – Not Initialized
        Select Case Seat.GroupType
            ' Only S, M and E are mapped. S, the first seat, is drawn as right, and E, the last
            ' seat, is drawn as left. Any other code falls through and returns the default value
            ' of SeatStyle.
            Case "S"c
                Return SeatingData.SeatStyle.right
            Case "M"c
                Return SeatingData.SeatStyle.Mid
            Case "E"c
                Return SeatingData.SeatStyle.left
        End Select
    End Function

#Region " Method ----> SeatingHtmlGenerator.GetAreaWithSmallestSeats()"
    ''' <summary>
    ''' Gets the <see cref="SeatingData.Area">Area</see> object
    ''' With the smallest seat
    ''' </summary>
    ''' <returns><see cref="SeatingData.Area">Area</see> with smallest seats</returns>
    ''' <remarks></remarks>
#End Region ' "Method ----> SeatingHtmlGenerator.GetAreaWithSmallestSeats()"
    Private Function GetAreaWithSmallestSeats() As SeatingData.AreaWithSize
        Dim smallestArea As SeatingData.AreaWithSize = Nothing
        For Each thisArea As SeatingData.AreaWithSize In SeatDataModel.Areas
            If smallestArea Is Nothing Then
                smallestArea = thisArea
            ElseIf thisArea.Width / thisArea.ColumnCount < smallestArea.Width / smallestArea.ColumnCount Then
                smallestArea = thisArea
            End If
        Next
        Return smallestArea
    End Function

    Private Function GetAreaWidth(ByVal Area As SeatingData.AreaWithSize) As Double
        Dim theatre As SeatingData.TheatreWithBounds = SeatDataModel
        Dim Width As Double = Area.Width

        ' The parts that stick out past either side bound are trimmed, and the result is given as
        ' a percentage of the bounded width. Example: Left 5, Width 30 and bounds 10 to 90 give 25
        ' / 80 * 100 = 31.25.
        If Area.Left < theatre.BoundaryLeft Then
            Width -= theatre.BoundaryLeft - Area.Left
        End If

        If Area.Left + Area.Width > theatre.BoundaryRight Then
            Width -= (Area.Left + Area.Width) - theatre.BoundaryRight
        End If
        Return Math.Round(Width / (theatre.BoundaryRight - theatre.BoundaryLeft) * 100, 4)
    End Function

    Private Function GetAreaHeight(ByVal Area As SeatingData.AreaWithSize) As Double
        Dim theatre As SeatingData.TheatreWithBounds = SeatDataModel
        Dim Height As Double = Area.Height

        ' Only the bottom is trimmed, because the visible range is BoundaryTop to 100. Example:
        ' Top 5, Height 30 and BoundaryTop 10 give 25 / 90 * 100 = 27.7778.
        If Area.Top < theatre.BoundaryTop Then
            Height -= theatre.BoundaryTop - Area.Top
        End If
        Return Math.Round(Height / (100 - theatre.BoundaryTop) * 100, 4)
    End Function

#Region "Method ----> SeatingHtmlGenerator.CalculateTheatreSize()"
    ''' <summary>
    ''' This function calculates the theatre size in relation to the 
    ''' seat images and the proportions of the seats
    ''' </summary>
    ''' <returns>The theatre size</returns>
#End Region '"Method ----> SeatingHtmlGenerator.CalculateTheatreSize()"
    Private Function CalculateTheatreSize() As Size
        Dim theatre As SeatingData.TheatreWithBounds = SeatDataModel
        Dim xdimension As Double, ydimension As Double
        ' This needs layout data, because every area and the model are cast to their sized types
        ' and throw otherwise. An empty area list gives Nothing here.
        Dim areaWithSmallestSeats As SeatingData.AreaWithSize = GetAreaWithSmallestSeats()
        Dim imageSize = GetImageSizeForArea(areaWithSmallestSeats)
        ' Example: the smallest area has 20 columns and width 40, the image size is 28 and the
        ' bounds run 10 to 90, so the width is 20 * 28 * 80 / 40 = 1120 px. With 10 rows, height
        ' 30 and BoundaryTop 10, the height is 10 * 28 * 90 / 30 = 840 px.
        xdimension = (areaWithSmallestSeats.ColumnCount * imageSize * (theatre.BoundaryRight - theatre.BoundaryLeft)) / areaWithSmallestSeats.Width
        ydimension = (areaWithSmallestSeats.RowCount * imageSize * (100 - theatre.BoundaryTop)) / areaWithSmallestSeats.Height

        Return New Size(Math.Round(xdimension, 4), Math.Round(ydimension, 4))
    End Function

#Region "Class ----> SeatingHtmlGenerator.Size"
    ''' <summary>
    ''' Instantiates a <see cref="SeatingHtmlGenerator.Size">Size</see>
    ''' </summary>
    ''' <remarks></remarks>
#End Region '"Class ----> SeatingHtmlGenerator.Size"
    Private Structure Size
        Private _Width As Double
        Private _Height As Double

        Public Sub New(ByVal Width As Double, ByVal Height As Double)
            Me.Width = Width
            Me.Height = Height
        End Sub

        Public Property Width() As Double
            Get
                Return _Width
            End Get
            Set(ByVal value As Double)
                _Width = value
            End Set
        End Property

        Public Property Height() As Double
            Get
                Return _Height
            End Get
            Set(ByVal value As Double)
                _Height = value
            End Set
        End Property
    End Structure
End Class
