' Stand-in for the game's image server (https://imageserver.eveonline.com): character portraits,
' corporation and alliance logos, type icons and ship renders.
Imports System.Net

''' <summary>
''' Serves /{Character|Corporation|Alliance|InventoryType|Render}/{id}_{size}.{jpg|png} from Images,
''' the pictures the test hands in keyed by "{folder}/{id}", for the sizes the server offers that
''' folder; anything else is not found.
''' </summary>
Public Class ImageServer
    Inherits StubServer

    Private Shared ReadOnly _sizes As New Dictionary(Of String, Integer()) From {
        {"Character", {32, 64, 128, 256, 512, 1024}}, {"Corporation", {32, 64, 128, 256}}, {"Alliance", {32, 64, 128}},
        {"InventoryType", {32, 64}}, {"Render", {32, 64, 128, 256, 512}}}

    ''' <summary>
    ''' The pictures, keyed by folder and id, e.g. "Character/90000001".
    ''' </summary>
    Public Property Images As New Dictionary(Of String, Byte())

    Protected Overrides Function Answer(request As HttpListenerRequest) As Reply
        Dim m = Text.RegularExpressions.Regex.Match(request.Url.AbsolutePath, "^/(\w+)/(\d+)_(\d+)\.(jpg|png)$")
        Dim image As Byte() = Nothing
        If m.Success AndAlso _sizes.ContainsKey(m.Groups(1).Value) AndAlso _sizes(m.Groups(1).Value).Contains(Integer.Parse(m.Groups(3).Value)) AndAlso
            (m.Groups(4).Value = "jpg") = (m.Groups(1).Value = "Character") AndAlso
            Images.TryGetValue($"{m.Groups(1).Value}/{m.Groups(2).Value}", image) Then
            Return New Reply(200, "image/" & If(m.Groups(4).Value = "jpg", "jpeg", "png"), image)
        End If
        Return New Reply(404, "text/plain", "Not found")
    End Function
End Class
