Imports System
Imports System.Collections.Generic
Imports System.Web

Namespace Product
''' <summary>
''' No need extends product domain since this feature is easy to use.
''' </summary>
Public Class ProductBookmarkController

    ''' <summary>
    ''' Adds the specified product ID.
    ''' </summary>
    ''' <param name="productID">The product ID.</param>
    ''' <param name="productName">Name of the product.</param>
    Public Sub Add(ByVal productID As Integer, ByVal productName As String)
        Dim newCookie As HttpCookie = Nothing
        ' Reusing the request cookie keeps the bookmarks already stored.
        If HttpContext.Current.Request.Cookies("productBookmark") Is Nothing Then
            newCookie = New HttpCookie("productBookmark")
        Else
            newCookie = HttpContext.Current.Request.Cookies("productBookmark")
        End If
        Dim cookieValue As String = String.Format("{0}|{1}", productID.ToString, HttpUtility.UrlEncode(productName))
        ' Keyed by product ID, so adding the same product again overwrites its entry instead of
        ' duplicating it. Add(42, "Mug") stores key "42" with value "42|Mug". The name is URL-encoded,
        ' so an "&", "=" or "|" in it stays inside its entry.
        newCookie.Values(productID.ToString) = cookieValue
        ' Changes reach the browser only by sending the cookie back in the response. With no
        ' Expires set, it lasts for the browser session.
        HttpContext.Current.Response.Cookies.Add(newCookie)
    End Sub

    ''' <summary>
    ''' Removes the specified product ID.
    ''' </summary>
    ''' <param name="productID">The product ID.</param>
    Public Sub Remove(ByVal productID As Integer)
        Dim newCookie As HttpCookie = HttpContext.Current.Request.Cookies("productBookmark")
        If newCookie Is Nothing Then
            Return
        End If
        newCookie.Values.Remove(productID.ToString)
        HttpContext.Current.Response.Cookies.Add(newCookie)
    End Sub

    ''' <summary>
    ''' Clears this instance.
    ''' </summary>
    Public Sub Clear()
        Dim newCookie As HttpCookie = HttpContext.Current.Request.Cookies("productBookmark")
        If newCookie Is Nothing Then
            Return
        End If
        newCookie.Values.Clear()
        HttpContext.Current.Response.Cookies.Add(newCookie)
    End Sub

    ''' <summary>
    ''' Gets the items.
    ''' </summary>
    Public Function GetItems() As Dictionary(Of Integer, String)
        Dim cookieCol As HttpCookie = HttpContext.Current.Request.Cookies("productBookmark")
        If IsNothing(cookieCol) Then
            Return Nothing
        End If
        Dim items As New Dictionary(Of Integer, String)
        For i As Integer = 0 To cookieCol.Values.Count - 1
            ' One empty entry makes the whole result Nothing, the same as having no cookie, so
            ' callers must check for Nothing.
            If cookieCol.Values(i).Length = 0 Then
                Return Nothing
            End If
            Dim splitData() As String = cookieCol.Values(i).Split("|"c)
            Dim productID As Integer
            ' An entry that is not "id|name", as a cookie the client changed may hold, also gives Nothing.
            If splitData.Length <> 2 OrElse Not Integer.TryParse(splitData(0), productID) Then Return Nothing
            items.Add(productID, HttpUtility.UrlDecode(splitData(1)))
        Next
        Return items
    End Function

End Class
End Namespace
