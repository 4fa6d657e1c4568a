' Turns text layout descriptions into structures. A line is split on ";" into page size, name and
' blocks. Page size "s" selects a single width and height pair, and any other page size turns each
' remaining field into a LayoutBlock of six space-separated numbers. Every decimal goes through
' ParseDouble, which always uses "." as the separator whatever the current culture.
Option Strict On
Option Explicit On

Imports System.Globalization

Friend Module General
    Public Function ParseDouble(ByVal str As String, ByRef out As Double) As Boolean
        If str = "" Then Return False

        ' A trailing "." gets a "0" appended, so "4." is parsed as "4.0".
        If str.Chars(str.Length - 1) = "." Then
            str &= "0"
        End If

        ' Only a leading sign and a decimal point are allowed, so "1e3", "1,000" or " 4" fail,
        ' return False and leave out at 0.
        Return Double.TryParse(str, _
            NumberStyles.AllowDecimalPoint Or NumberStyles.AllowLeadingSign, _
            GetFormatProvider(), out)
    End Function

    Public Function GetFormatProvider() As NumberFormatInfo
        Dim nfi As New NumberFormatInfo
        nfi.NumberDecimalSeparator = "."
        Return nfi
    End Function

    Public Structure LayoutBlock
        Public ImageNumber As Integer
        Public ImagesPerLine As Integer
        Public RectangleHeight As Double
        Public RectangleWidth As Double
        Public Y As Double
        Public X As Double

        Public Sub New(ByVal ValueList As String)
            Dim vals() As String = ValueList.Split(" "c)
            ' Fields are number, per line, width, height, X, Y: "4 2 4 5 0 10" gives width 4,
            ' height 5, X 0, Y 10. CInt throws on bad text, but a failed ParseDouble just leaves
            ' 0.
            ImageNumber = CInt(vals(0))
            ImagesPerLine = CInt(vals(1))
            ParseDouble(vals(3), RectangleHeight)
            ParseDouble(vals(2), RectangleWidth)
            ParseDouble(vals(5), Y)
            ParseDouble(vals(4), X)
        End Sub
    End Structure

    Public Structure SimpleLayoutBlock
        Public RectangleHeight As Double
        Public RectangleWidth As Double

        Public Sub New(ByVal Line As String)
            Dim vals() As String = Line.Split(" "c)
            ' Width comes first, so "4 6" gives width 4 and height 6.
            ParseDouble(vals(1), RectangleHeight)
            ParseDouble(vals(0), RectangleWidth)
        End Sub
    End Structure

    Public Structure LayoutDataStruct
        Public PageSize As String
        Public Name As String
        Public LayoutSet As List(Of LayoutBlock)
        Public SimpleLayout As SimpleLayoutBlock
        Private _isSimpleLayout As Boolean

        ''' <summary>
        ''' Expects one layout line: page size, name and blocks separated by ";". A composite
        ''' layout, such as "8x11;name;4 2 4 5 0 0;2 2 3 2 0 10", has one or more LayoutBlock
        ''' values. A simple layout, such as "s;name;4 6", has one SimpleLayoutBlock value.
        ''' </summary>
        Public Sub New(ByVal Line As String)
            Dim vals() As String = Line.Split(";"c)
            PageSize = vals(0)
            Name = vals(1)
            ' Only one of SimpleLayout or LayoutSet is filled, and the other keeps its default
            ' value.
            _isSimpleLayout = IsLayoutSimple(PageSize)
            If _isSimpleLayout Then
                SimpleLayout = New SimpleLayoutBlock(vals(2))
            Else
                LayoutSet = New List(Of LayoutBlock)
                For I As Integer = 2 To vals.Length - 1
                    LayoutSet.Add(New LayoutBlock(vals(I)))
                Next
            End If
        End Sub

        Public ReadOnly Property IsSimpleLayout() As Boolean
            Get
                Return _isSimpleLayout
            End Get
        End Property
    End Structure

    Public Function IsLayoutSimple(ByVal Line As String) As Boolean
        ' The match is exact and case-sensitive, so "S" counts as a composite layout.
        Return Line = "s"
    End Function
End Module
