''' <summary>
''' Each test hands PageHost a setup sub that builds a seat model and sets SeatingControl options.
''' PageHost then renders the test page, and the test matches the returned HTML against expected
''' fragments. MakeArea turns rows of status letters into seats, MakeSofa joins seats into sofas,
''' and OneAreaTheatre wires one area into a Theatre with common image settings. Src and
''' ScriptVariable pull single values out of the markup, so assertions can name a seat by row and
''' column or a script variable by name. The last test sends the view state of a first GET back as a
''' POST, so that the page sees a postback.
''' </summary>
Public Class SeatingControlTests

    ''' <summary>
    ''' Builds an area from one string a row, row index 0 first, one character a seat by its
    ''' SeatStatus: A Available, S Sold, H House, W Wheelchair, C Companion, X Select,
    ''' U Unavailable, P Placeholder; a dot where no seat stands. Rows are named A, B, ...
    ''' </summary>
    Private Shared Function MakeArea(Of T As {Area, New})(ByVal number As Integer, ByVal category As AreaCategory, ByVal ParamArray rows() As String) As T
        ' The New constraint lets one builder make either Area or AreaWithSize. The alternate
        ' description "Zone n" is what UseAlternateLanguage is expected to show.
        Dim area As New T With {.AreaNumber = number, .AreaDescription = "Area " & number, .AreaDescriptionAlt = "Zone " & number, .AreaCategory = category}
        ' The column count comes from rows(0), so no row may be longer than the first, and at
        ' least one row must be given.
        area.Seats = New Seat(rows.Length - 1, rows(0).Length - 1) {}
        For r As Integer = 0 To rows.Length - 1
            Dim name As String = Chr(Asc("A") + r)
            area.Rows.Add(New Row With {.PhysicalName = name})
            For c As Integer = 0 To rows(r).Length - 1
                If rows(r)(c) <> "."c Then
                    ' The letters in "ASHWCXUP" follow the SeatStatus declaration order, so
                    ' IndexOf yields the enum value; for example "X" is at index 5, which is
                    ' Select. Ids join the row name and the 1-based column, so row 1, column 2
                    ' gives "B3".
                    area.Seats(r, c) = New Seat(CType("ASHWCXUP".IndexOf(rows(r)(c)), SeatStatus)) With {.Id = name & (c + 1), .RowIndex = r, .ColumnIndex = c, .Area = area}
                End If
            Next
        Next
        ' This fills only the category's back-reference; the caller must still add the area to
        ' Theatre.Areas.
        category.Areas.Add(area)
        ' The area is returned so that callers can change seats, names or sizes before rendering.
        Return area
    End Function

    ''' <summary>Makes the seats from column first on, in row 0, one sofa: S, M..., E.</summary>
    Private Shared Sub MakeSofa(ByVal area As Area, ByVal first As Integer, ByVal count As Integer)
        ' One list is shared by every seat of the sofa, so each seat's Group is the same instance.
        Dim group As New List(Of Seat)
        For c As Integer = first To first + count - 1
            group.Add(area.Seats(0, c))
            area.Seats(0, c).Group = group
            area.Seats(0, c).IsSofaSeat = True
            ' With first 0 and count 3, column 0 gets S, column 1 gets M and column 2 gets E. With
            ' a count of 1, the only seat gets S, because the first test wins.
            area.Seats(0, c).GroupType = If(c = first, "S"c, If(c = first + count - 1, "E"c, "M"c))
        Next
    End Sub

    ''' <summary>
    ''' This makes one area, number 1, in category "0001" with SeatsToAllocate 2, drawn 500 px wide
    ''' with image sizes 24 and 32. The area is returned so that callers can adjust its seats.
    ''' </summary>
    Private Shared Function OneAreaTheatre(ByVal control As SeatingControl, ByVal ParamArray rows() As String) As Area
        Dim category As New AreaCategory With {.SeatsToAllocate = 2}
        Dim theatre As New Theatre
        theatre.AreaCategories.Add("0001", category)
        theatre.Areas.Add(MakeArea(Of Area)(1, category, rows))
        control.SeatDataModel = theatre
        control.Width = Unit.Pixel(500)
        control.SeatImageSizes = {24, 32}
        control.ImageStore = "img/"
        control.ImageFormat = "png"
        control.IncludeSeatName = True
        Return theatre.Areas(0)
    End Function

    Private Shared Function Src(ByVal html As String, ByVal row As Integer, ByVal col As Integer) As String
        ' The pattern needs src first, then data-row and data-col side by side. With no match, the
        ' group value is an empty string, so a missing seat fails as a mismatch and not as an
        ' exception.
        Return Regex.Match(html, "src=""([^""]*)""[^>]*data-row=""" & row & """ data-col=""" & col & """").Groups(1).Value
    End Function

    Private Shared Function ScriptVariable(ByVal html As String, ByVal name As String) As String
        ' "." does not cross a newline, so the captured value stays on the declaration's own line,
        ' up to its last ";".
        Return Regex.Match(html, "var " & name & " = (.*);\r?\n").Groups(1).Value
    End Function

    Private Shared Sub PlainTheatre(ByVal control As SeatingControl)
        OneAreaTheatre(control, "AS.", "PAA")
        control.IncludeRowDescription = True
    End Sub

    <Fact>
    Public Sub PlainTheatreRendersScreenAreaSeatsPopupAndHiddenField()
        Dim html As String = PageHost.Render(AddressOf PlainTheatre)
        Assert.Contains("<div class=""Seating-Screen"" style=""width:500px;""><img src=""img/SeatScreen.png"" style=""width:100%;"" />", html)
        Assert.Contains("<span class=""Screen-AreaName"">Area 1</span><table id=""Seating_1"" class=""Seating-Area"" data-area-number=""1""", html)
        ' Rows and columns come from the highest index down, every seat at the smallest size.
        Assert.Contains("<tr><td style=""min-width:24px;"" class=""Seating-RowLabel"">B</td><td style=""height:24px;width:24px;""><p style=""width:24px;line-height:24px;"">B3</p>" &
                        "<img src=""img/24/standard_available.png"" data-row=""1"" data-col=""2"" data-name=""B"" data-type=""Available"" /></td>", html)
        ' B2 before A2 shows rows drawn from index 1 down; A2 before A1 shows columns drawn from
        ' the highest index down.
        Assert.True(html.IndexOf(">B2<") < html.IndexOf(">A2<") AndAlso html.IndexOf(">A2<") < html.IndexOf(">A1<"))
        ' The placeholder B1 and the gap at A3 leave empty sized cells; row labels stand at both ends.
        Assert.DoesNotContain(">B1<", html)
        ' B1 is column 0, so its cell is the last one before row B's right-hand label.
        Assert.Contains("<td style=""height:24px;width:24px;""></td><td style=""min-width:24px;"" class=""Seating-RowLabel"">B</td>", html)
        ' The gap at A3 is column 2, so it is the first cell after row A's left-hand label.
        Assert.Contains("<td style=""min-width:24px;"" class=""Seating-RowLabel"">A</td><td style=""height:24px;width:24px;""></td><td", html)
        Assert.Equal(2, Regex.Matches(html, "class=""Seating-RowLabel"">A<").Count)
        Assert.Contains("<table class=""Seating-Popup"" cellpadding=""0"" cellspacing=""0""><tr><td class=""Seating-PopupMessage""></td>", html)
        ' The name is prefixed by the control's ID "Seating", and the postback test posts under
        ' that name.
        Assert.Contains("<input type=""hidden"" id=""SelectedSeatsHiddenField"" name=""Seating$SelectedSeatsHiddenField"" />", html)
    End Sub

    Private Shared Sub PlainTheatreOtherOptions(ByVal control As SeatingControl)
        OneAreaTheatre(control, "AS.", "PAA")
        control.UseAlternateLanguage = True
        control.ShowPlaceholderSeats = True
        control.IncludeSeatName = False
    End Sub

    <Fact>
    Public Sub PlainTheatreOptionsChangeLabelPlaceholdersNamesAndRowLabels()
        Dim html As String = PageHost.Render(AddressOf PlainTheatreOtherOptions)
        Assert.Contains(">Zone 1</span>", html)
        Assert.Contains("data-row=""1"" data-col=""0"" data-name=""B"" data-type=""Placeholder""", html)
        ' Without seat names the paragraph holds &nbsp;. The sold seat A2 and its paragraph carry
        ' the unselectable class.
        Assert.Contains("<p unselectable=""on"" class=""unselectable"" style=""width:24px;line-height:24px;"">&nbsp;</p><img src=""img/24/sold.png"" class=""unselectable"" data-row=""0""", html)
        ' IncludeRowDescription is left unset here, so no row labels appear.
        Assert.DoesNotContain("Seating-RowLabel", html)
    End Sub

    Private Shared Sub LayoutTheatre(ByVal control As SeatingControl)
        Dim category As New AreaCategory With {.SeatsToAllocate = 2}
        ' Using TheatreWithBounds is what makes m_isLayout true in the script test.
        Dim theatre As New TheatreWithBounds With {.BoundaryLeft = 10, .BoundaryRight = 90, .BoundaryTop = 10, .ScreenStart = 30, .ScreenWidth = 40}
        theatre.AreaCategories.Add("0001", category)
        Dim small As AreaWithSize = MakeArea(Of AreaWithSize)(1, category, "AAAA", "AAAA")
        ' Area 1 spans 20 to 28 across and 20 to 26 upward, well inside the bounds.
        small.Left = 20 : small.Top = 20 : small.Width = 8 : small.Height = 6
        ' Row A lies below BoundaryTop, row B crosses it, and column 1 crosses BoundaryLeft.
        Dim clipped As AreaWithSize = MakeArea(Of AreaWithSize)(2, category, "AAAA", ".AAA", "AAAA")
        ' Area 2's three rows share 6 units of height, 2 each, so they stand at 7–9, 9–11 and
        ' 11–13.
        clipped.Left = 7 : clipped.Top = 7 : clipped.Width = 16 : clipped.Height = 6
        ' Emptying the name makes row B an unlabelled row, which is drawn as &nbsp; in the label
        ' tables.
        clipped.Rows(1).PhysicalName = String.Empty
        theatre.Areas.Add(small)
        theatre.Areas.Add(clipped)
        control.SeatDataModel = theatre
        control.Width = Unit.Pixel(1000)
        control.SeatImageSizes = {24, 28}
        control.ImageStore = "img/"
        control.ImageFormat = "png"
        control.IncludeRowDescription = True
        control.RowDescriptionWidth = 28
    End Sub

    <Fact>
    Public Sub LayoutTheatreSizesAndPlacesScreenAreasRowsAndLabels()
        Dim html As String = PageHost.Render(AddressOf LayoutTheatre)
        ' Size 28 would make the theatre 4 * 28 * 80 / 8 = 1120 px wide for the smallest seats,
        ' so 24 is taken: 960 x 720 px. The screen stands 90 - 70 = 20 of the bounded 80 from the right.
        Assert.Contains("<div class=""Seating-Screen"" style=""width:960px;""><img src=""img/SeatScreen.png"" style=""width:50%;position:absolute;left:240px;"" />", html)
        Assert.Contains("<div class=""Seating-Container"" style=""width:1026px;height:720px;""><div class=""Seating-RowLabelContainer Seating-RowLabelContainer-Left"">", html)
        Assert.Contains("<div class=""Seating-Theatre"" style=""width:960px;height:720px;"" data-originalsize=""720""><table id=""Seating_1""", html)
        ' Area 1's numbers work out as left (90 − 20 − 8) / 80 = 77.5%, top (100 − 20 − 6) / 90 =
        ' 82.2222%, width 8 / 80 and height 6 / 90.
        Assert.Contains("style=""left:77.5%;top:82.2222%;width:10%;height:6.6667%;table-layout:fixed;""", html)
        ' Area 2's left is (90 − 7 − 16) / 80 = 83.75%. Its width of 16.25% is 13 / 80, the 3
        ' units left of BoundaryLeft being removed. Its top is 87 / 90, and its height is 3 / 90,
        ' the part above BoundaryTop: 7 + 6 − 10.
        Assert.Contains("style=""left:83.75%;top:96.6667%;width:16.25%;height:3.3333%;table-layout:fixed;""", html)
        Assert.DoesNotContain("Screen-AreaName", html)
        ' Seat size is chosen per area: area 1 draws at 24 px and area 2 at 28 px.
        Assert.Equal("img/24/standard_available.png", Src(html, 0, 0))
        Assert.Equal("img/28/standard_available.png", Src(html, 2, 0))
        ' Area 2 keeps rows C and B; B is cut to 28 * 1 / 2 px and its empty cell to 28 * 1 / 4 px.
        Dim area2 As String = Regex.Match(html, "<table id=""Seating_2"".*?</table>", RegexOptions.Singleline).Value
        ' Row A of area 2 lies wholly below BoundaryTop, so only rows B and C remain.
        Assert.Equal(2, Regex.Matches(area2, "<tr").Count)
        Assert.Contains("<tr style=""height:14px;"">", area2)
        Assert.Contains("<td style=""width:7px;""></td>", area2)
        ' Each label column holds a table per area; area 2's drops row A and cuts its unlabelled B like the seats.
        Assert.Equal(2, Regex.Matches(html, "<td style=""background-color:white;"">C</td>").Count)
        ' Row A is drawn only for area 1, area 2's row A being dropped, so again there is one
        ' label per column.
        Assert.Equal(2, Regex.Matches(html, "<td style=""background-color:white;"">A</td>").Count)
        Assert.Equal(2, Regex.Matches(html, "<tr style=""height:14px;""><td>&nbsp;</td>").Count)
        ' The count is 2 areas times 2 label columns.
        Assert.Equal(4, Regex.Matches(html, "<table style=""position:absolute;top:").Count)
        Assert.True(html.IndexOf("Seating-RowLabelContainer-Left") < html.IndexOf("Seating-Theatre") AndAlso
                    html.IndexOf("Seating-Theatre") < html.IndexOf("Seating-RowLabelContainer-Right"))
    End Sub

    Private Shared Sub SpecialSeatsShown(ByVal control As SeatingControl)
        ' Column 5 is a selected seat flagged as a wheelchair seat, so its picture becomes
        ' wheelchair_selected.
        OneAreaTheatre(control, "ASHWCX").Seats(0, 5).IsWheelchair = True
        control.ShowWheelchairSeats = True
    End Sub

    Private Shared Sub SpecialSeatsHidden(ByVal control As SeatingControl)
        OneAreaTheatre(control, "ASHWCX")
        control.ShowHouseSeats = True
    End Sub

    <Fact>
    Public Sub SeatPicturesFollowStatusAndShowSettings()
        Dim shown As String = PageHost.Render(AddressOf SpecialSeatsShown)
        ' While only wheelchair seats are shown, the house seat draws as sold, and wheelchair and
        ' companion seats get their own pictures.
        Assert.Equal({"img/24/standard_available.png", "img/24/sold.png", "img/24/sold.png", "img/24/wheelchair_available.png", "img/24/companion_available.png", "img/24/wheelchair_selected.png"},
                     Enumerable.Range(0, 6).Select(Function(c) Src(shown, 0, c)))
        ' A wheelchair seat drawn as such gets no name text.
        Assert.DoesNotContain(">A4<", shown)
        Dim hidden As String = PageHost.Render(AddressOf SpecialSeatsHidden)
        ' With house seats shown and wheelchair seats not, the wheelchair and companion seats draw
        ' as sold, and the selected seat draws as standard.
        Assert.Equal({"img/24/house_available.png", "img/24/sold.png", "img/24/sold.png", "img/24/standard_selected.png"},
                     Enumerable.Range(2, 4).Select(Function(c) Src(hidden, 0, c)))
        ' The hidden wheelchair seat keeps its name and its data-type, though its picture is sold.
        Assert.Contains(">A4</p><img src=""img/24/sold.png"" data-row=""0"" data-col=""3"" data-name=""A"" data-type=""Wheelchair""", hidden)
    End Sub

    Private Shared Sub Sofas(ByVal control As SeatingControl)
        ' Seat A1 is sold and lies in the first sofa, A1–A3; A4–A5 form the second sofa.
        Dim area As Area = OneAreaTheatre(control, "SAAAA")
        MakeSofa(area, 0, 3)
        MakeSofa(area, 3, 2)
    End Sub

    Private Shared Sub SofasPartSelectable(ByVal control As SeatingControl)
        Sofas(control)
        control.AllowPartSelectionUsedSofas = True
    End Sub

    Private Shared Sub SofasDisabled(ByVal control As SeatingControl)
        Sofas(control)
        control.CinemaSofaEnabled = SeatingControl.YesOrNo.N
    End Sub

    <Fact>
    Public Sub SofaSeatsGetSuffixesAndPartlySoldSofasDrawSold()
        Dim html As String = PageHost.Render(AddressOf Sofas)
        ' Because A1 is sold, every seat of its sofa draws sold. Sofa ends map S to right and E to
        ' left.
        Assert.Equal({"img/24/sold_sofa_right.png", "img/24/sold_sofa_mid.png", "img/24/sold_sofa_left.png", "img/24/standard_sofa_right_available.png", "img/24/standard_sofa_left_available.png"},
                     Enumerable.Range(0, 5).Select(Function(c) Src(html, 0, c)))
        html = PageHost.Render(AddressOf SofasPartSelectable)
        ' With part selection of used sofas allowed, the free middle seat A2 draws available.
        Assert.Equal("img/24/standard_sofa_mid_available.png", Src(html, 0, 1))
        html = PageHost.Render(AddressOf SofasDisabled)
        ' With sofas switched off, seats draw plain: the sold A1 as sold and the free A3 as
        ' standard.
        Assert.Equal({"img/24/sold.png", "img/24/standard_available.png"}, {Src(html, 0, 0), Src(html, 0, 2)})
    End Sub

    Private Shared Sub ScriptSettings(ByVal control As SeatingControl)
        Dim area As Area = OneAreaTheatre(control, "AS")
        area.AreaCategory.SelectedSeats.Add(area.Seats(0, 0))
        ' The standing area is not allocated seating, which decides the category's treatment
        ' asserted in the test.
        Dim standing As New AreaCategory With {.SeatsToAllocate = 3}
        control.SeatDataModel.AreaCategories.Add("0002", standing)
        Dim standingArea As Area = MakeArea(Of Area)(2, standing, "A")
        standingArea.IsAllocatedSeating = False
        control.SeatDataModel.Areas.Add(standingArea)
        control.SeatMovementType = SeatingControl.SeatMovementTypeEnum.Sequential
        control.SeatFirstOrder = True
        control.MaxTickets = 4
        control.AreaCategoryNames = New Dictionary(Of String, String) From {{"0001", "Stalls"}}
        control.CinemaSofaEnabled = SeatingControl.YesOrNo.N
        control.AllowSingleSeatBetweenSeats = True
        control.AllowSingleSeatGapFromAisleMsg = "aisle"
        control.AllowSingleSeatGapFromSoldSeats = True
        control.SpecialSeatsFollowLogic = True
        control.RequireWheelchairToPurchaseCompanionSeat = True
        control.RequireWheelchairToPurchaseCompanionSeatMsg = "need"
        control.CreateLegacyCompanionSeats = True
        control.AllowPartSelectionUnusedSofas = True
        ' These rule settings are read back through m_validationRules.
        control.ChangeAreaGeneric = 5
    End Sub

    <Fact>
    Public Sub ScriptVariablesCarryModelSelectionAndRules()
        Dim html As String = PageHost.Render(AddressOf ScriptSettings)
        Dim theatre = New JavaScriptSerializer().DeserializeObject(ScriptVariable(html, "m_theatre"))
        Assert.Equal(2, theatre("Areas").Length)
        ' The two-dimensional Seats array comes back as one flat array, A1 then A2.
        Assert.Equal({"A1", "A2"}, CType(theatre("Areas")(0)("Seats"), Object()).Select(Function(s) CStr(s("Id"))))
        Assert.Equal("A", theatre("Areas")(0)("Rows")(0)("PhysicalName"))
        ' The keys keep the order in which the categories were added.
        Assert.Equal({"0001", "0002"}, CType(theatre("AreaCategories"), Dictionary(Of String, Object)).Keys)
        ' The standing category is not all allocated seating, so it is zeroed and its seat drawn unavailable.
        Assert.Equal("[{""AreaCategoryCode"":""0001"",""Seats"":[{""RowIndex"":0,""ColumnIndex"":0,""AreaNumber"":1}]}]", ScriptVariable(html, "m_selectedSeats"))
        Assert.Equal("img/24/unavailable.png", Regex.Match(html, "<table id=""Seating_2"".*?src=""([^""]*)""", RegexOptions.Singleline).Groups(1).Value)
        Assert.Equal("'sequential'", ScriptVariable(html, "m_selectionMode"))
        ' Only rules given a value are non-null: the sofa switch set to N yields its own name, the
        ' legacy-companion flag yields "True" and ChangeAreaGeneric yields "5".
        Assert.Equal("{""SingleSeatGapFromAisle"":""aisle"",""CinemaSofaEnabled"":""CinemaSofaEnabled"",""RequireWheelchairToPurchaseCompanionSeat"":""need""," &
                     """WarnCompanionSeatsRemovedWithWheelchair"":null,""CreateLegacyCompanionSeats"":""True"",""AllSeatsInOrderMustBeSelected"":null," &
                     """ValidationMultipleNumberOfSeats"":null,""AllSeatsAllocated"":null,""InvalidSeatSelected"":null,""InvalidAreaSelected"":null," &
                     """WheelChairSelected"":null,""UnallocatedAreaSelected"":null,""SinglePartiallyFilledSofa"":null,""ChangeAreaSpecific"":null,""ChangeAreaGeneric"":""5""}",
                     ScriptVariable(html, "m_validationRules"))
        Assert.Equal("false", ScriptVariable(html, "m_sofaSeatingEnabled"))
        Assert.Equal("""SelectedSeatsHiddenField""", ScriptVariable(html, "m_hiddenFieldId"))
        Assert.Equal("false", ScriptVariable(html, "m_isLayout"))
        Assert.Equal("true", ScriptVariable(html, "m_isSeatFirst"))
        ' The value 4 equals MaxTickets from ScriptSettings.
        Assert.Equal("4", ScriptVariable(html, "m_seatsToAllocate"))
        Assert.Equal("{""0001"":""Stalls""}", ScriptVariable(html, "m_areaCategoryNames"))
        ' Only the bounded theatre reports itself as a layout.
        Assert.Equal("true", ScriptVariable(PageHost.Render(AddressOf LayoutTheatre), "m_isLayout"))
    End Sub

    <Fact>
    Public Sub PostbackReturnsTheHiddenFieldValue()
        Dim html As String = PageHost.Render(AddressOf PlainTheatre)
        ' The first GET's view state and event validation must be posted back, or the page would
        ' not treat the next request as a postback. The pattern expects name, id and value in that
        ' order.
        Dim form As String = String.Join("&", From m In Regex.Matches(html, "name=""(__VIEWSTATE|__EVENTVALIDATION)"" id=""\w+"" value=""([^""]*)""").Cast(Of Match)()
                                              Select m.Groups(1).Value & "=" & HttpUtility.UrlEncode(m.Groups(2).Value))
        html = PageHost.Render(AddressOf PlainTheatre, form & "&" & HttpUtility.UrlEncode("Seating$SelectedSeatsHiddenField") & "=1-0-2|1-1-2")
        ' The label shows the posted hidden-field text unchanged, so SelectedSeatsString returns
        ' what the browser sent.
        Assert.Contains("<span id=""Selected"">1-0-2|1-1-2</span>", html)
    End Sub

End Class
