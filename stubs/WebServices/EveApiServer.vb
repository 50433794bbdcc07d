' Stand-in for the game's old XML API (https://api.eveonline.com): the account, char, corp, eve and
' server routes that Services calls, with the API's error answer.
Imports System.Globalization
Imports System.Net

''' <summary>
''' Answers from World, a document of entities the test hands in, in the API's own names:
''' key (keyID, vCode, accessMask, type, expires, paidUntil, createDate, logonCount, logonMinutes;
''' a character child per characterID on the key), character (its sheet and info fields as
''' attributes, rowset children), corporation (corporationID, corporationName), order, contract,
''' item, bid, logEntry, asset (nested assets), location, station and server (serverOpen,
''' onlinePlayers). Rows belong to the character or corporation named by their charID, issuerID,
''' issuerCorpID, assigneeID, acceptorID or ownerID. Answers are cached for CacheSeconds; a wrong key
''' or vCode, or an owner not on the key, gets the API's error answer.
''' </summary>
Public Class EveApiServer
    Inherits StubServer

    Private Const _timeFormat As String = "yyyy-MM-dd HH:mm:ss"
    Private Shared ReadOnly _ownerAttributes As String() = {"charID", "issuerID", "issuerCorpID", "assigneeID", "acceptorID", "ownerID"}
    Private Shared ReadOnly _sheetRowsets As String() = {"skills", "corporationTitles", "corporationRoles", "corporationRolesAtHQ",
        "corporationRolesAtBase", "corporationRolesAtOther", "implants", "jumpClones", "jumpCloneImplants"}

    ''' <summary>
    ''' The entities served.
    ''' </summary>
    Public Property World As New XElement("world")

    ''' <summary>
    ''' Seconds from currentTime to cachedUntil in every answer.
    ''' </summary>
    Public Property CacheSeconds As Integer = 300

    Protected Overrides Function Answer(request As HttpListenerRequest) As Reply
        Dim q = request.QueryString
        Dim path = request.Url.AbsolutePath.ToLowerInvariant()
        Select Case path
            Case "/server/serverstatus.xml.aspx"
                Return Wrap(New XElement("result", AsElements(World.Element("server"))))
            Case "/eve/conquerablestationlist.xml.aspx"
                Return Wrap(Rowset("outposts", World.Elements("station")))
            Case "/eve/characterid.xml.aspx", "/eve/charactername.xml.aspx"
                Dim found = If(path.Contains("characterid"),
                    q("names").Split(","c).Select(Function(n) If(Character("name", n), <character name=<%= n %> characterID="0"/>)),
                    q("ids").Split(","c).Select(Function(i) Character("characterID", i)).Where(Function(c) c IsNot Nothing))
                Return Wrap(Rowset("characters", found.Select(Function(c) <row name=<%= c.@name %> characterID=<%= c.@characterID %>/>)))
            Case "/eve/ownerid.xml.aspx"
                Return Wrap(Rowset("owners", q("names").Split(","c).Select(AddressOf OwnerRow)))
            Case "/eve/characterinfo.xml.aspx"
                Dim c = Character("characterID", q("characterID"))
                If c Is Nothing Then Return ApiError(400, 105, "Invalid characterID.")
                Return Wrap(New XElement("result",
                    <characterID><%= c.@characterID %></characterID>, <characterName><%= c.@name %></characterName>,
                    <race><%= c.@race %></race>, <bloodline><%= c.@bloodLine %></bloodline>,
                    <corporationID><%= c.@corporationID %></corporationID>, <corporation><%= c.@corporationName %></corporation>,
                    <corporationDate><%= c.@corporationDate %></corporationDate>, <securityStatus><%= c.@securityStatus %></securityStatus>,
                    Rowset("employmentHistory", c.Elements("rowset").Where(Function(r) r.@name = "employmentHistory").Elements("row")).Elements()))
        End Select

        Dim key = World.Elements("key").FirstOrDefault(Function(k) k.@keyID = q("keyID"))
        If key Is Nothing OrElse key.@vCode <> q("vCode") Then Return ApiError(403, 203, "Authentication failure.")
        Dim characters = key.Elements("character").Select(Function(k) Character("characterID", k.@characterID)).Where(Function(c) c IsNot Nothing).ToList()
        Select Case path
            Case "/account/accountstatus.xml.aspx"
                Return Wrap(New XElement("result", From name In {"paidUntil", "createDate", "logonCount", "logonMinutes"}
                                                   Select New XElement(name, key.Attribute(name)?.Value)))
            Case "/account/apikeyinfo.xml.aspx"
                Return Wrap(New XElement("result", <key accessMask=<%= key.@accessMask %> type=<%= key.@type %> expires=<%= key.@expires %>>
                                                      <%= CharacterRows(characters, "characterName") %>
                                                  </key>))
            Case "/account/characters.xml.aspx"
                Return Wrap(New XElement("result", CharacterRows(characters, "name")))
        End Select

        ' The char and corp routes serve one owner: a character on the key or its corporation.
        Dim owner = q("characterID")
        If Not characters.Any(Function(c) c.@characterID = owner OrElse c.@corporationID = owner) Then
            Return ApiError(403, 201, "Character does not belong to account.")
        End If
        Dim contracts = World.Elements("contract").Where(Function(c) OwnedBy(c, owner)).ToList()
        Select Case path.Substring(path.IndexOf("/"c, 1))
            Case "/charactersheet.xml.aspx"
                Dim c = Character("characterID", owner)
                Return Wrap(New XElement("result", AsElements(c), From name In _sheetRowsets
                                                                  Select Rowset(name, c.Elements("rowset").Where(Function(r) r.@name = name).Elements("row")).Elements()))
            Case "/marketorders.xml.aspx"
                Return Wrap(Rowset("orders", World.Elements("order").Where(Function(o) OwnedBy(o, owner))))
            Case "/contracts.xml.aspx"
                Return Wrap(Rowset("contractList", contracts.Where(Function(c) q("contractID") Is Nothing OrElse c.@contractID = q("contractID"))))
            Case "/contractitems.xml.aspx"
                If Not contracts.Any(Function(c) c.@contractID = q("contractID")) Then Return ApiError(400, 135, "Owner is not the owner of all itemIDs or a non-existant itemID was passed in.")
                Return Wrap(Rowset("itemList", World.Elements("item").Where(Function(i) i.@contractID = q("contractID"))))
            Case "/contractbids.xml.aspx"
                Return Wrap(Rowset("bidList", World.Elements("bid").Where(Function(b) contracts.Any(Function(c) c.@contractID = b.@contractID))))
            Case "/containerlog.xml.aspx"
                Return Wrap(Rowset("containerLog", World.Elements("logEntry").Where(Function(e) OwnedBy(e, owner))))
            Case "/assetlist.xml.aspx"
                Return Wrap(Rowset("assets", World.Elements("asset").Where(Function(a) OwnedBy(a, owner))))
            Case "/locations.xml.aspx"
                Dim ids = q("IDs").Split(","c)
                Return Wrap(Rowset("locations", World.Elements("location").Where(Function(l) OwnedBy(l, owner) AndAlso ids.Contains(l.@itemID))))
        End Select
        Return New Reply(404, "text/html", "Not found")
    End Function

    Private Function Character(attribute As String, value As String) As XElement
        Return World.Elements("character").FirstOrDefault(Function(c) String.Equals(c.Attribute(attribute)?.Value, value, StringComparison.OrdinalIgnoreCase))
    End Function

    Private Function OwnerRow(name As String) As XElement
        Dim c = Character("name", name)
        If c IsNot Nothing Then Return <row ownerID=<%= c.@characterID %> ownerName=<%= name %> ownerGroupID="1"/>
        Dim corporation = World.Elements("corporation").FirstOrDefault(Function(e) e.@corporationName = name)
        If corporation IsNot Nothing Then Return <row ownerID=<%= corporation.@corporationID %> ownerName=<%= name %> ownerGroupID="2"/>
        Return <row ownerID="0" ownerName=<%= name %> ownerGroupID="0"/>
    End Function

    Private Shared Function OwnedBy(row As XElement, owner As String) As Boolean
        Return _ownerAttributes.Any(Function(a) row.Attribute(a)?.Value = owner)
    End Function

    ''' <summary>
    ''' The characters rowset of the account routes, the name in the given attribute.
    ''' </summary>
    Private Shared Function CharacterRows(characters As IEnumerable(Of XElement), nameAttribute As String) As XElement
        Return Rowset("characters", From c In characters
                                    Select New XElement("row", New XAttribute(nameAttribute, c.@name),
                                        From a In {"characterID", "corporationID", "corporationName", "allianceID", "allianceName", "factionID", "factionName"}
                                        Select New XAttribute(a, If(c.Attribute(a)?.Value, If(a.EndsWith("ID"), "0", ""))))).Elements().Single()
    End Function

    ''' <summary>
    ''' A result holding one rowset of the given entities as rows; nested entities become a contents rowset.
    ''' </summary>
    Private Shared Function Rowset(name As String, entities As IEnumerable(Of XElement)) As XElement
        Return New XElement("result", New XElement("rowset", New XAttribute("name", name), entities.Select(AddressOf AsRow)))
    End Function

    Private Shared Function AsRow(entity As XElement) As XElement
        Dim row As New XElement("row", entity.Attributes())
        Dim children = entity.Elements().Where(Function(e) e.Name <> "rowset").ToList()
        If children.Count <> 0 Then row.Add(New XElement("rowset", New XAttribute("name", "contents"), children.Select(AddressOf AsRow)))
        Return row
    End Function

    ''' <summary>
    ''' An entity's attributes as elements, as the API writes single values.
    ''' </summary>
    Private Shared Function AsElements(entity As XElement) As IEnumerable(Of XElement)
        Return entity.Attributes().Select(Function(a) New XElement(a.Name, a.Value)).ToList()
    End Function

    Private Function Wrap(result As XElement) As Reply
        Return Envelope(200, result)
    End Function

    Private Function ApiError(status As Integer, code As Integer, message As String) As Reply
        Return Envelope(status, <error code=<%= code %>><%= message %></error>)
    End Function

    Private Function Envelope(status As Integer, content As XElement) As Reply
        Dim now = Date.UtcNow
        Dim doc = <eveapi version="2">
                      <currentTime><%= now.ToString(_timeFormat, CultureInfo.InvariantCulture) %></currentTime>
                      <%= content %>
                      <cachedUntil><%= now.AddSeconds(CacheSeconds).ToString(_timeFormat, CultureInfo.InvariantCulture) %></cachedUntil>
                  </eveapi>
        Return New Reply(status, "text/xml; charset=utf-8", doc.ToString())
    End Function
End Class
