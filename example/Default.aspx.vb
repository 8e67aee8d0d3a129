''' <summary>
''' The example page's code: builds a small theatre for the seat plan on every request and,
''' after a postback, shows the choice that the browser script left in the hidden field.
''' </summary>
Public Class DefaultPage
    Inherits Page
    Protected Seating As SeatingControl
    Protected Selected As Label

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)
        ' Row A first; S sold, X selected, a dot where no seat stands.
        Dim plan As String() = {"AXAA", "AS.A", "AAAA"}
        Dim category As New AreaCategory With {.SeatsToAllocate = 2}
        Dim area As New Area With {.AreaNumber = 1, .AreaDescription = "Stalls", .AreaCategory = category}
        area.Seats = New Seat(plan.Length - 1, plan(0).Length - 1) {}
        For r As Integer = 0 To plan.Length - 1
            Dim rowName As String = Chr(Asc("A") + r)
            area.Rows.Add(New Row With {.PhysicalName = rowName})
            For c As Integer = 0 To plan(r).Length - 1
                Dim status As SeatStatus = If(plan(r)(c) = "S"c, SeatStatus.Sold, If(plan(r)(c) = "X"c, SeatStatus.Select, SeatStatus.Available))
                If plan(r)(c) <> "."c Then area.Seats(r, c) = New Seat(status) With {.Id = rowName & (c + 1), .RowIndex = r, .ColumnIndex = c, .Area = area}
            Next
        Next
        category.Areas.Add(area)
        category.SelectedSeats.Add(area.Seats(0, 1))
        Dim theatre As New Theatre
        theatre.Areas.Add(area)
        theatre.AreaCategories.Add("0001", category)

        Seating.SeatDataModel = theatre
        Seating.SeatImageSizes = {24, 32}
        Seating.ImageStore = "images/"
        Seating.ImageFormat = "png"
        If IsPostBack Then Selected.Text = Server.HtmlEncode(Seating.SelectedSeatsString)
    End Sub
End Class
