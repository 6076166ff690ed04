''' <summary>
''' One page of a converted PDF: its number (from 1), its TIFF bytes, and whether its colour is kept.
''' </summary>
Public Class AbcDocEntry

    Public _pageNumber As Integer
    Public _aByte As Byte()
    Public _preserveColorOnPage As Boolean

    Public Sub New(pageNumber As Integer, aByte As Byte())
        Me._pageNumber = pageNumber
        Me._aByte = aByte
    End Sub

    Public Sub New(pageNumber As Integer, aByte As Byte(), preserveColorOnPage As Boolean)
        Me._pageNumber = pageNumber
        Me._aByte = aByte
        Me._preserveColorOnPage = preserveColorOnPage
    End Sub

    Public Sub New(pageNumber As Integer, preserveColorOnPage As Boolean)
        Me._pageNumber = pageNumber
        Me._preserveColorOnPage = preserveColorOnPage
    End Sub

End Class
