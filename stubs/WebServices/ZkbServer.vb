' Stand-in for zKillboard's API (https://zkillboard.com/api/): kill lists by character (kills,
' losses or both) and by location, with limit, page, order and time filters, sent with Date and
' Expires headers.
Imports System.Globalization
Imports System.Net
Imports Newtonsoft.Json.Linq

''' <summary>
''' Filters Kills, the kills the test hands in (in the killboard's JSON: killmail_id, killmail_time,
''' solar_system_id, victim, attackers, items, zkb with locationID and hash), by the path's
''' segments, newest first unless asked otherwise. Expires lies CacheSeconds after Date.
''' </summary>
Public Class ZkbServer
    Inherits StubServer

    Public Property Kills As New List(Of JObject)
    Public Property CacheSeconds As Integer = 3600

    Protected Overrides Function Answer(request As HttpListenerRequest) As Reply
        If Not request.Url.AbsolutePath.StartsWith("/api/") Then Return New Reply(404, "text/plain", "Not found")
        Dim segments = request.Url.AbsolutePath.Substring(5).Split({"/"c}, StringSplitOptions.RemoveEmptyEntries)
        Dim chosen = Kills.AsEnumerable()
        Dim characters As String() = Nothing
        Dim side = String.Empty
        Dim ascending = False
        Dim limit = 200
        Dim page = 1
        Dim i = 0
        While i < segments.Length
            Dim value = If(i + 1 < segments.Length, segments(i + 1), String.Empty)
            Select Case segments(i)
                Case "characterID" : characters = value.Split(","c) : i += 1
                Case "solarSystemID" : chosen = chosen.Where(Function(k) value.Split(","c).Contains(CStr(k("solar_system_id")))) : i += 1
                Case "locationID" : chosen = chosen.Where(Function(k) CStr(k("zkb")?("locationID")) = value) : i += 1
                Case "startTime" : chosen = chosen.Where(Function(k) KillTime(k) >= ParseTime(value)) : i += 1
                Case "endTime" : chosen = chosen.Where(Function(k) KillTime(k) <= ParseTime(value)) : i += 1
                Case "pastSeconds" : chosen = chosen.Where(Function(k) KillTime(k) >= Date.UtcNow.AddSeconds(-CInt(value))) : i += 1
                Case "limit" : limit = CInt(value) : i += 1
                Case "page" : page = CInt(value) : i += 1
                Case "orderDirection" : ascending = value = "asc" : i += 1
                Case "kills", "losses" : side = segments(i)
                ' In this stub, no-items, no-attackers and api-only are accepted and ignored, so
                ' each kill comes back whole; on the killboard, no-items and no-attackers strip
                ' those parts from the kills returned.
                Case "no-items", "no-attackers", "api-only"
                Case Else : Return New Reply(400, "application/json", $"{{""error"":""Unknown modifier {segments(i)}""}}")
            End Select
            i += 1
        End While
        If characters IsNot Nothing Then
            chosen = chosen.Where(Function(k) (side <> "kills" AndAlso characters.Contains(CStr(k("victim")?("character_id")))) OrElse
                                              (side <> "losses" AndAlso If(k("attackers"), New JArray()).Any(Function(a) characters.Contains(CStr(a("character_id"))))))
        End If
        chosen = If(ascending, chosen.OrderBy(Function(k) CLng(k("killmail_id"))), chosen.OrderByDescending(Function(k) CLng(k("killmail_id"))))
        Dim list As New JArray(chosen.Skip((page - 1) * limit).Take(limit))
        Dim result As New Reply(200, "application/json; charset=utf-8", list.ToString())
        Dim now = Date.UtcNow
        result.Headers("Date") = now.ToString("r", CultureInfo.InvariantCulture)
        result.Headers("Expires") = now.AddSeconds(CacheSeconds).ToString("r", CultureInfo.InvariantCulture)
        Return result
    End Function

    Private Shared Function KillTime(kill As JObject) As Date
        Return CDate(kill("killmail_time")).ToUniversalTime()
    End Function

    Private Shared Function ParseTime(value As String) As Date
        Return Date.ParseExact(value, "yyyyMMddHHmm", CultureInfo.InvariantCulture, DateTimeStyles.AssumeUniversal Or DateTimeStyles.AdjustToUniversal)
    End Function
End Class
