' Holds the application-wide state and helpers. The module creates one shared instance of each
' game subsystem when it is first used. Those instances are read by DrawStatusBar, which turns
' them into the two-row, 1280-pixel status bar. SoundManager keeps every loaded clip in one keyed
' collection and drives the native sound calls through SoundTrack handles. ConfigStore keeps
' settings as string pairs, reads them from an XML file, and writes them back to the path that
' Load remembered.
Imports System.Xml

Public Module [Shared]
    '起動時にロード
    Public MainForm As Form
    ''' <summary>
    ''' These New instances are created when the module is first touched, so every subsystem exists
    ''' before any form reads it; MainForm and Config have no New and stay Nothing until something
    ''' assigns them.
    ''' </summary>
    Public Images As New ImageCache
    Public Texts As New ColumnBuilder
    Public Sounds As New SoundManager
    Public Options As New FileHelper
    Public Config As ConfigStore
    Public Catalog As New LabelTables
    Public Events As New GameDataStore
    Public Player As New KingdomState
    Public Kingdom As New VillageState
    Public Population As New TownManager
    Public Military As New PartyState
    Public Stats As New WorkshopManager
    Public Turns As New HorseRanch
    Public Satisfaction As New CityPopulation
    Public Missions As New StockRegistry
    Public Achievements As New UnusedSettings
    '定数（ゲーム固有）
    Public Const TrialProductKey As String = "ieokptrial"
    Public Const ProductKey As String = "ieokp"
    Public Const TrialTitle As String = "体験版　僕は王国行政官プラス"
    Public Const Title As String = "僕は王国行政官プラス"
    '変数（汎用）
    Public Separators As String = "/:;.,\"
    '関数（汎用）
    Public Sub AddTextEntry(ByRef entries As Collection, ByVal text As String, ByVal value As Integer, ByVal note As String, Optional ByVal flag As Boolean = False, Optional ByVal number As Integer = 0, Optional ByVal color As String = "ffffff")
        ' The row has ten slots but only slots 0 to 5 are filled here. The flag, number and color
        ' defaults give each entry a full six-value shape, so readers of the collection can index
        ' all of them.
        Dim row As New FieldRow(10, False)
        row.SetText(0, text)
        row.SetText(1, value)
        row.SetText(2, note)
        row.SetText(3, flag)
        row.SetText(4, number)
        row.SetText(5, color)
        entries.Add(row)
    End Sub
#Region "共通描画"
    Public Sub DrawStatusBar(ByRef g As Graphics)
        ' The background and season icon are drawn straight onto g before any text. The text
        ' blocks are only collected here and drawn at the end, so every number lands on top of the
        ' images.
        g.DrawImage(Images.Get("mainbar2"), 0, 0, New Rectangle(0, 0, 1280, 40), GraphicsUnit.Pixel)
        ' Season is joined onto the image key, so each season value needs a matching cached image
        ' of at least 40x40.
        g.DrawImage(Images.Get("season" & Player.Season), 0, 0, New Rectangle(0, 0, 40, 40), GraphicsUnit.Pixel)
        Dim items As New Collection
        '日時
        GraphicsHelpers.AddTextBlock(items, Player.Year, -10000, "", "", 80, 0, 50, 20, StringAlignment.Far, Nothing, "")
        GraphicsHelpers.AddTextBlock(items, Player.TurnOfSeason, -10000, "", "", 80, 20, 50, 20, StringAlignment.Far, Nothing, "")
        ' When the funds cannot cover upkeep, the funds figure gets the red color argument
        ' "ff0000" instead of the default empty color.
        If Player.CanAffordUpkeep() = True Then
            GraphicsHelpers.AddTextBlock(items, Player.Funds, -10000, "", "", 200, 0, 100, 20, StringAlignment.Near, Nothing, "")
        Else
            GraphicsHelpers.AddTextBlock(items, Player.Funds, -10000, "ff0000", "", 200, 0, 100, 20, StringAlignment.Near, Nothing, "")
        End If
        Dim upkeepCost As Integer = Player.GetUpkeepCost()
        GraphicsHelpers.AddTextBlock(items, upkeepCost, -10000, "", "", 310, 0, 50, 20, StringAlignment.Far, Nothing, "")
        GraphicsHelpers.AddTextBlock(items, Player.GetBaseUpkeep(), -10000, "", "", 400, 0, 80, 20, StringAlignment.Far, Nothing, "")
        GraphicsHelpers.AddTextBlock(items, Player.Materials, -10000, "", "", 660, 0, 80, 20, StringAlignment.Near, Nothing, "")
        ' Shows the orders left after tourists out of all orders. For example, 7 orders with 2
        ' tourists reads "5 / 7".
        Dim ordersText As String = (Player.Orders - Player.Tourists) & " / " & Player.Orders
        GraphicsHelpers.AddTextBlock(items, ordersText, -10000, "", "", 550, 0, 90, 20, StringAlignment.Center, Nothing, "")
        GraphicsHelpers.AddTextBlock(items, Player.KingdomPoints, -10000, "", "", 760, 0, 60, 20, StringAlignment.Near, Nothing, "")
        Dim idleCount As Integer = Turns.CountIdle()
        Dim livingCount As Integer = Turns.CountLiving()
        Dim capacity As Integer = Turns.GetCapacity()
        Dim ranchText As String = ""
        ' The ranch reads idle/living/capacity. Only the living count is wrapped in a color tag
        ' when it passes capacity; for example, 3 idle, 12 living and 10 capacity renders as
        ' 3/12/10 with 12 in red.
        If livingCount > capacity Then
            ranchText = idleCount & "/<color ff0000>" & livingCount & "</color>/" & capacity
        Else
            ranchText = idleCount & "/" & livingCount & "/" & capacity
        End If
        GraphicsHelpers.AddTextBlock(items, ranchText, -10000, "", "", 840, 0, 130, 20, StringAlignment.Center, Nothing, "")
        GraphicsHelpers.AddTextBlock(items, Stats.UrgentCount(), -10000, "", "", 990, 0, 30, 20, StringAlignment.Near, Nothing, "")
        GraphicsHelpers.AddTextBlock(items, Stats.ProcessingCount(), -10000, "", "", 1040, 0, 30, 20, StringAlignment.Near, Nothing, "")
        GraphicsHelpers.AddTextBlock(items, Player.Renown, -10000, "", "", 1090, 0, 30, 20, StringAlignment.Near, Nothing, "")
        GraphicsHelpers.AddTextBlock(items, Military.CountDeployedUnits() & " / " & Military.CountActiveUnits() & " / " & Player.UnitSlots, -10000, "", "", 1140, 0, 140, 20, StringAlignment.Center, Nothing, "")
        ' Here + binds tighter than &, so 1 is added to the reward value before the text is
        ' joined. With 4 researched and a reward value of 2, the block reads "4 / 3".
        GraphicsHelpers.AddTextBlock(items, Population.CountResearched() & " / " & Player(LabelTables.RewardKind.DistrictExpansion) + 1, -10000, "", "", 200, 20, 80, 20, StringAlignment.Center, Nothing, "")
        Dim populationText As String = ""
        Dim populationWeight As Integer = Satisfaction.GetTotalPopulationWeight()
        ' The population limit is the kingdom income plus the towns' level bonus. The weight turns
        ' red only when it is strictly above this sum; a weight equal to the limit stays
        ' uncolored.
        Dim populationLimit As Integer = Kingdom.Income + Population.TotalLevelBonus()
        If populationWeight <= populationLimit Then
            populationText = populationWeight & "/" & populationLimit & "/" & Player.Food
        Else
            populationText = "<color ff0000>" & populationWeight & "</color>/" & populationLimit & "/" & Player.Food
        End If
        GraphicsHelpers.AddTextBlock(items, populationText, -10000, "", "", 300, 20, 140, 20, StringAlignment.Center, Nothing, "")
        Dim totalQuantity As Integer = Stats.GetTotalQuantity()
        Dim storageCapacity As Integer = Stats.GetStorageCapacity()
        Dim storageText As String = ""
        ' Storage is flagged only when the total quantity is strictly greater than capacity, which
        ' matches the ranch check.
        If totalQuantity > storageCapacity Then
            storageText = "<color ff0000>" & totalQuantity & "</color>/" & storageCapacity
        Else
            storageText = totalQuantity & "/" & storageCapacity
        End If
        GraphicsHelpers.AddTextBlock(items, storageText, -10000, "", "", 460, 20, 130, 20, StringAlignment.Center, Nothing, "")
        GraphicsHelpers.AddTextBlock(items, Population.Points, -10000, "", "", 610, 20, 50, 20, StringAlignment.Near, Nothing, "")
        GraphicsHelpers.AddTextBlock(items, Satisfaction.GetCitizenCount(), -10000, "", "", 680, 20, 50, 20, StringAlignment.Near, Nothing, "")
        '不満
        Dim columnWidth As Integer = 130
        ' There are four citizen types, one 130-pixel column each. The counts land at x 750, 880,
        ' 1010 and 1140 on the second row, with the icon 50 pixels and the score 70 pixels to the
        ' right of each count.
        For i As Integer = 1 To 4
            Dim citizenCount As Integer = Satisfaction.CountCitizensOfType(i)
            GraphicsHelpers.AddTextBlock(items, citizenCount, -10000, "", "", 750 + (i - 1) * columnWidth, 20, 50, 20, StringAlignment.Near, Nothing, "")
            ' A type with no citizens shows only its zero count. The rank icon and the score are
            ' skipped for it.
            If citizenCount > 0 Then
                ' GetScoreRank's result is used as the Y offset of a 20x20 source cell in the list
                ' image, so it picks which row of the sprite strip is drawn.
                g.DrawImage(Images.Get("不満リスト"), 800 + (i - 1) * columnWidth, 20, New Rectangle(0, Satisfaction.GetScoreRank(Satisfaction.GetFacilityScore(i)), 20, 20), GraphicsUnit.Pixel)
                GraphicsHelpers.AddTextBlock(items, Satisfaction.GetFacilityScore(i), -10000, "", "", 820 + (i - 1) * columnWidth, 20, 50, 20, StringAlignment.Near, Nothing, "")
            End If
        Next
        ' Every collected block is drawn here in the order it was added, each with the same
        ' 14-point bold font.
        For Each block As GraphicsHelpers.TextBlock In items
            GraphicsHelpers.DrawMarkupText(g, block.BuildMarkup(), UiFonts.UiFont14Bold, block.GetBounds(), block.GetBackColor(), block.Alignment, True)
        Next
    End Sub
#End Region
#Region "変換"
    Public Function ToLegacyKind(ByVal spotType As LabelTables.MapSpotType) As LabelTables.FacilityKind
        ' Nothing makes this the enum's zero value, so any spot type not listed in the Select
        ' comes back as that default.
        Dim kind As LabelTables.FacilityKind = Nothing
        Select Case spotType
            Case LabelTables.MapSpotType.Farm
                kind = LabelTables.FacilityKind.Farm
            Case LabelTables.MapSpotType.Orchard
                kind = LabelTables.FacilityKind.Orchard
            Case LabelTables.MapSpotType.GatheringHut
                kind = LabelTables.FacilityKind.GatheringHut
            Case LabelTables.MapSpotType.Lumberyard
                ' This is the one pair whose names differ: the map's Lumberyard is the facility
                ' Sawmill. FromLegacyKind maps it back the other way.
                kind = LabelTables.FacilityKind.Sawmill
            Case LabelTables.MapSpotType.Ranch
                kind = LabelTables.FacilityKind.Ranch
            Case LabelTables.MapSpotType.Mine
                kind = LabelTables.FacilityKind.Mine
        End Select
        Return kind
    End Function
    Public Function FromLegacyKind(ByVal kind As LabelTables.FacilityKind) As LabelTables.MapSpotType
        ' Facility kinds outside the six handled cases return the MapSpotType zero value instead
        ' of failing.
        Dim spotType As LabelTables.MapSpotType = Nothing
        Select Case kind
            Case LabelTables.FacilityKind.Sawmill
                spotType = LabelTables.MapSpotType.Lumberyard
            Case LabelTables.FacilityKind.GatheringHut
                spotType = LabelTables.MapSpotType.GatheringHut
            Case LabelTables.FacilityKind.Farm
                spotType = LabelTables.MapSpotType.Farm
            Case LabelTables.FacilityKind.Orchard
                spotType = LabelTables.MapSpotType.Orchard
            Case LabelTables.FacilityKind.Ranch
                spotType = LabelTables.MapSpotType.Ranch
            Case LabelTables.FacilityKind.Mine
                spotType = LabelTables.MapSpotType.Mine
        End Select
        Return spotType
    End Function
#End Region
End Module
Public Class SoundManager
    ''' <summary>
    ''' The collection is keyed by track name, and a track's position in it sets its native handle.
    ''' </summary>
    Private tracks As New Collection
    Private seVolumeValue As Integer = 50, bgmVolumeValue As Integer = 50
    Private currentBgm As String
    Public Sub StopBgm()
        ' Stops only the first Ogg track reported as playing, then exits the loop, which assumes
        ' at most one background track plays at a time.
        For Each track As SoundTrack In tracks
            If track.Kind = SoundTrack.TrackKind.Ogg Then
                If SoundToolsNative.STNumPlaying(track.Handle) = 1 Then
                    SoundToolsNative.STStop(track.Handle, 0)
                    currentBgm = ""
                    Exit For
                End If
            End If
        Next
    End Sub
    '鳴っている音をすべて止める
    Public Sub StopAll()
        For Each track As SoundTrack In tracks
            If SoundToolsNative.STNumPlaying(track.Handle) > 0 Then SoundToolsNative.STStop(track.Handle, 0)
        Next
        currentBgm = ""
    End Sub
    Public Function IsTrackPlaying(ByVal name As String) As Boolean
        Dim playing As Boolean = False
        Try
            ' Indexing the collection with a name that was never loaded throws. The exception is
            ' swallowed, so unknown names simply report False.
            If SoundToolsNative.STNumPlaying(CType(tracks(name), SoundTrack).Handle) = 1 Then playing = True
        Catch ex As Exception
        End Try
        Return playing
    End Function
    Public Sub PlayTrack(ByVal name As String)
        If name = "" Then Return
        Dim found As Boolean = False
        For Each track As SoundTrack In tracks
            If track.Name = name Then
                found = True
                If track.Kind = SoundTrack.TrackKind.Ogg Then
                    ' A volume of zero or less acts as mute: the track is found but not started.
                    ' For background music this also leaves the current music playing.
                    If bgmVolumeValue <= 0 Then Exit For
                    ' The current background music is stopped before the new one starts, so two
                    ' looping tracks never overlap. The new track gets the music volume through
                    ' STSetVolume, because Ogg playback in SoundTrack.Play ignores the volume
                    ' argument.
                    StopBgm()
                    SoundToolsNative.STSetVolume(track.Handle, bgmVolumeValue)
                    track.Play(seVolumeValue)
                    currentBgm = track.Name
                Else
                    If seVolumeValue <= 0 Then Exit For
                    track.Play(seVolumeValue)
                End If
                Exit For
            End If
        Next
    End Sub
    Public Function LoadTrack(ByVal name As String, ByRef data() As Byte, ByVal kind As SoundTrack.TrackKind, Optional ByVal loopStart As Integer = 0) As Object
        Dim loaded As Object = False
        Try
            ' Handles are numbered by load order (first track 1, second 2, and so on). A failure
            ' reading the bytes, for example an empty array, or a name that already exists in the
            ' collection, is caught and reported as a False result.
            Dim track As New SoundTrack(name, tracks.Count + 1, data, kind, loopStart)
            tracks.Add(track, name)
            loaded = True
        Catch ex As Exception
        End Try
        Return loaded
    End Function
    Public Property SeVolume As Integer
        Get
            Return seVolumeValue
        End Get
        Set(value As Integer)
            ' Only the stored value changes here. Sound effects pick it up the next time PlayTrack
            ' starts one.
            seVolumeValue = value
        End Set
    End Property
    Public Property BgmVolume As Integer
        Get
            Return bgmVolumeValue
        End Get
        Set(value As Integer)
            bgmVolumeValue = value
            ' Unlike SeVolume, a new music volume is pushed to every loaded Ogg track right away,
            ' so music that is already looping changes volume at once.
            For Each track As SoundTrack In tracks
                If track.Kind = SoundTrack.TrackKind.Ogg Then SoundToolsNative.STSetVolume(track.Handle, bgmVolumeValue)
            Next
        End Set
    End Property
End Class
Public Class SoundTrack
    Private trackHandle As Integer, trackName As String, trackKindValue As TrackKind
    Public Sub Play(Optional ByVal volume As Integer = 50)
        If trackKindValue = TrackKind.Ogg Then
            ' Ogg tracks always loop, so they are stopped only through StopBgm or StopAll. Wave
            ' tracks play with the volume that is passed in.
            SoundToolsNative.STLoop(trackHandle)
        Else
            SoundToolsNative.STPlayEx(trackHandle, 0, volume, 2)
        End If
    End Sub
    Public Sub New(ByVal name As String, ByVal handle As Integer, ByRef data As Byte(), ByVal kind As TrackKind, Optional ByVal loopStart As Integer = 0)
        trackName = name
        trackHandle = handle
        trackKindValue = kind
        If trackKindValue = TrackKind.Ogg Then
            ' The first element is passed by reference, which hands the native reader the start of
            ' the byte buffer. An empty array throws here, and LoadTrack catches that.
            SoundToolsNative.STReadOggBytes(trackHandle, data(0), loopStart, 0)
        Else
            SoundToolsNative.STReadBytes(trackHandle, data(0), 2)
        End If
    End Sub
    Public ReadOnly Property Name As String
        Get
            Return trackName
        End Get
    End Property
    Public ReadOnly Property Handle As Integer
        Get
            Return trackHandle
        End Get
    End Property
    Public ReadOnly Property Kind As TrackKind
        Get
            Return trackKindValue
        End Get
    End Property
    Public Enum TrackKind
        Ogg = 1
        Wave = 2
    End Enum
End Class
Public Class ConfigStore
    Private values As New Dictionary(Of String, String), filePath As String
    Public Sub New()
    End Sub
    Public Sub Save()
        ' Nothing compares equal to "" in Visual Basic, so Save does nothing until Load has
        ' remembered a path.
        If filePath = "" Then Return
        Dim doc As New XmlDocument()
        Dim declaration As XmlDeclaration = doc.CreateXmlDeclaration("1.0", "UTF-8", Nothing)
        doc.AppendChild(declaration)
        Dim root As XmlElement = doc.CreateElement("Setting")
        ' Each pair becomes a List element holding a Key and a Value, which is the layout Load
        ' reads back.
        For Each key As String In values.Keys
            Dim listElement As XmlElement = doc.CreateElement("List")
            Dim value As String = values(key)
            Dim keyElement As XmlElement = doc.CreateElement("Key")
            keyElement.InnerText = key
            Dim valueElement As XmlElement = doc.CreateElement("Value")
            valueElement.InnerText = value
            listElement.AppendChild(keyElement)
            listElement.AppendChild(valueElement)
            root.AppendChild(listElement)
        Next
        doc.AppendChild(root)
        Try
            ' Only XmlException is caught here; any other exception raised while writing the file
            ' is passed on to the caller.
            doc.Save(filePath)
        Catch ex As XmlException
        End Try
    End Sub
    ''' <summary>
    ''' Remembers path for Save and reads the file in the form Save writes
    ''' (<Setting><List><Key/><Value/></List>…</Setting>). Returns True when the file was read.
    ''' </summary>
    Public Function Load(ByVal path As String) As Boolean
        ' The path is kept even when the file is missing or cannot be parsed, so a later Save
        ' creates the file there.
        filePath = path
        If Not System.IO.File.Exists(path) Then Return False
        Dim doc As New XmlDocument()
        Try
            doc.Load(path)
        Catch ex As XmlException
            Return False
        End Try
        For Each listElement As XmlNode In doc.SelectNodes("/Setting/List")
            Dim keyNode As XmlNode = listElement.SelectSingleNode("Key")
            Dim valueNode As XmlNode = listElement.SelectSingleNode("Value")
            ' Values go through the Item setter, so entries read from the file are merged into any
            ' settings already held. When a key appears more than once, the last one in the file
            ' wins.
            If keyNode IsNot Nothing AndAlso valueNode IsNot Nothing Then Item(keyNode.InnerText) = valueNode.InnerText
        Next
        Return True
    End Function
    Public Function HasKey(ByVal key As String) As Boolean
        Dim exists As Boolean = values.ContainsKey(key)
        Return exists
    End Function
    Default Public Property Item(ByVal key As String) As String
        Get
            ' A missing key reads as an empty string instead of throwing, so callers cannot tell a
            ' missing key from an empty value without HasKey.
            If values.ContainsKey(key) Then
                Return values(key)
            Else
                Return ""
            End If
        End Get
        Set(ByVal value As String)
            ' Setting a key adds it if it is new or overwrites it otherwise, so duplicates never
            ' throw.
            If values.ContainsKey(key) Then
                values(key) = value
            Else
                values.Add(key, value)
            End If
        End Set
    End Property
End Class
