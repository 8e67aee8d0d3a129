''' <summary>
''' The seat data model that a page builds and sets on SeatingControl.SeatDataModel. Area
''' coordinates (Top, Left, Width, Height) and the theatre bounds are percentages from 0 to 100,
''' with Top counted upward from the bottom. Back-references carry ScriptIgnore, so that
''' m_theatre can be serialized without cycles.
''' </summary>
Namespace visSeatingData

    Public Class Theatre
        Public Property Areas As New List(Of Area)
        Public Property AreaCategories As New Dictionary(Of String, AreaCategory)
    End Class

    Public Class TheatreWithBounds
        Inherits Theatre
        Public Property BoundaryLeft As Double
        Public Property BoundaryRight As Double = 100
        Public Property BoundaryTop As Double
        Public Property ScreenStart As Double
        Public Property ScreenWidth As Double
    End Class

    Public Class AreaCategory
        Public Property SeatsToAllocate As Integer
        <ScriptIgnore>
        Public Property Areas As New List(Of Area)
        Public Property SelectedSeats As New List(Of Seat)
    End Class

    Public Class Area
        Public Property AreaNumber As Integer
        Public Property AreaDescription As String
        Public Property AreaDescriptionAlt As String
        Public Property IsAllocatedSeating As Boolean = True
        Public Property AreaCategory As AreaCategory
        Public Property Top As Double
        Public Property Left As Double
        Public Property Rows As New List(Of Row)
        ''' <summary>Seats(row, column), Nothing where no seat stands.</summary>
        Public Property Seats As Seat(,) = New Seat(-1, -1) {}

        Public ReadOnly Property RowCount As Integer
            Get
                Return Seats.GetLength(0)
            End Get
        End Property

        Public ReadOnly Property ColumnCount As Integer
            Get
                Return Seats.GetLength(1)
            End Get
        End Property
    End Class

    Public Class AreaWithSize
        Inherits Area
        Public Property Width As Double
        Public Property Height As Double
    End Class

    Public Class Row
        Public Property PhysicalName As String = String.Empty
    End Class

    Public Class Seat
        ''' <summary>Status may be rewritten while the seat is drawn; OriginalSeatStatus keeps the status given here.</summary>
        Public Sub New(ByVal Status As SeatStatus)
            Me.Status = Status
            Me.OriginalSeatStatus = Status
        End Sub

        Public Property Id As String
        Public Property RowIndex As Integer
        Public Property ColumnIndex As Integer
        <ScriptIgnore>
        Public Property Area As Area
        Public Property Status As SeatStatus
        Public ReadOnly Property OriginalSeatStatus As SeatStatus
        ''' <summary>The seats of this seat's sofa, Nothing when it stands alone.</summary>
        <ScriptIgnore>
        Public Property Group As List(Of Seat)
        ''' <summary>S first, M middle, E last seat of a sofa.</summary>
        Public Property GroupType As Char
        Public Property IsSofaSeat As Boolean
        Public Property IsWheelchair As Boolean
    End Class

    Public Enum SeatStatus
        Available
        Sold
        House
        Wheelchair
        Companion
        [Select]
        Unavailable
        Placeholder
    End Enum

    ''' <summary>Single comes first, so a sofa position that GetSofaPosition does not map draws as a single seat.</summary>
    Public Enum SeatStyle
        [Single]
        left
        Mid
        right
    End Enum

End Namespace
