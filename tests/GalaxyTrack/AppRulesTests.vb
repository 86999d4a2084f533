Imports Galaxy_Track
Imports Resources
Imports RenleTro.RFID.EPCglobal.TDS

Namespace GalaxyTrack
    ''' <summary>
    ''' Checks rules of CodeHelper, PersistentSettings, TagLocation, TrailerInv and
    ''' LocationInventory that need no reader. ScreenTests reuses InDataFolder to give each screen
    ''' an empty data folder.
    ''' </summary>
    Public Class AppRulesTests

        ''' <summary>
        ''' Runs body with a fresh working directory, where the program's data folder ("App") is
        ''' made, and removes it afterwards.
        ''' </summary>
        Friend Shared Sub InDataFolder(ByVal body As Action)
            Dim previous As String = Environment.CurrentDirectory
            ' A random name under the temp directory means every call starts with no "App" folder.
            ' Settings and lists therefore load from their defaults or from files the test writes
            ' itself.
            Dim folder As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
            IO.Directory.CreateDirectory(folder)
            ' Relative paths such as IO.Path.Combine("App", ...) resolve against this directory
            ' for the whole process, not just the calling thread.
            Environment.CurrentDirectory = folder
            Try
                body()
            Finally
                ' Restored before the delete, so the folder being removed is no longer the current
                ' directory. Delete with True also removes everything body made inside it.
                Environment.CurrentDirectory = previous
                IO.Directory.Delete(folder, True)
            End Try
        End Sub

        Private Shared Function Read(ByVal rssi As Integer) As LLRPControl.TagActivity
            ' Only the RSSI differs between calls, so tests compare reads of one EPC by signal
            ' strength alone. CSByte throws OverflowException for values outside -128 to 127.
            Return New LLRPControl.TagActivity(New EPCMemory(0US, New UInt16() {&H3030US, &H3031US}), 1, CSByte(rssi))
        End Function

        <Fact>
        Public Sub CodeVersionIsADigitASpaceAndExactly28PrintableCharacters()
            ' Twenty-eight characters is the code length that every accepted string carries after
            ' its digit and space.
            Dim code As String = New String("A"c, 28)
            Assert.Equal(CodeHelper.CodeVersion.Version0, CodeHelper.GetCodeVersion("0 " & code))
            Assert.Equal(CodeHelper.CodeVersion.Version1, CodeHelper.GetCodeVersion("1 " & code))
            Assert.Equal(CodeHelper.CodeVersion.Version2, CodeHelper.GetCodeVersion("2 " & code))
            Assert.Equal(CodeHelper.CodeVersion.None, CodeHelper.GetCodeVersion("3 " & code))
            Assert.Equal(CodeHelper.CodeVersion.None, CodeHelper.GetCodeVersion("1 " & code & "A"))
            ' Still 28 characters, but the last is NUL, so the right length alone does not make a
            ' code.
            Assert.Equal(CodeHelper.CodeVersion.None, CodeHelper.GetCodeVersion("1 " & code.Substring(1) & ChrW(0)))
            ' Thirty characters in total, the same as a valid string, but with no space after the
            ' digit.
            Assert.Equal(CodeHelper.CodeVersion.None, CodeHelper.GetCodeVersion("1" & code & "A"))
        End Sub

        <Fact>
        Public Sub ConfiguredAntennasAndPowersSurviveARestart()
            InDataFolder(
                Sub()
                    ' First start: antenna 1 alone, both powers 30.
                    Dim first As New PersistentSettings
                    ' In an empty data folder Load falls back to defaults: four antenna flags with
                    ' only the first set, and 30 for both powers.
                    first.Load()
                    Dim antennas As Boolean() = CodeHelper.ParseBitString(first.AntennaData)
                    Assert.Equal(New Boolean() {True, False, False, False}, antennas)
                    Assert.Equal(30.0, first.InventoryPower)
                    Assert.Equal(30.0, first.InitalPower)

                    ' As frmConfig.SaveConfigData stores antenna 2 alone and 25.5 to write with.
                    antennas(0) = False
                    antennas(1) = True
                    first.AntennaData = CodeHelper.ToBitString(antennas)
                    first.InitalPower = 25.5
                    ' The save must report success; a second PersistentSettings then loads what
                    ' this one wrote.
                    Assert.True(first.SaveReaderDataToFile())

                    Dim restarted As New PersistentSettings
                    restarted.Load()
                    antennas = CodeHelper.ParseBitString(restarted.AntennaData)
                    Assert.Equal(CodeHelper.FlagCount, antennas.Length)
                    Assert.False(antennas(0))
                    Assert.True(antennas(1))
                    Assert.Equal(25.5, restarted.InitalPower)
                    ' The untouched inventory power keeps its default, so saving InitalPower does
                    ' not spill into InventoryPower.
                    Assert.Equal(30.0, restarted.InventoryPower)
                End Sub)
        End Sub

        <Fact>
        Public Sub LocationListsLoadAsFrmInitLocationReadsThem()
            InDataFolder(
                Sub()
                    ' This is "SITE 0001" plus 19 dots, making 28 characters, the length
                    ' GetCodeVersion accepts.
                    Dim code As String = "SITE 0001".PadRight(28, "."c)
                    Assert.Empty(CodeHelper.LoadLines("Site Locations"))

                    ' The slash in the name makes a "Truck " folder holding " Van Locations".
                    IO.Directory.CreateDirectory(IO.Path.Combine("App", "Truck "))
                    IO.File.WriteAllLines(IO.Path.Combine("App", "Truck / Van Locations"), New String() {"2 " & code, "", "7"})
                    ' The "2 " prefix is cut from the coded line, the blank line is dropped, and
                    ' the lone "7" is kept as it stands.
                    Assert.Equal(New String() {code, "7"}, CodeHelper.LoadLines("Truck / Van Locations"))

                    ' A line too short for its code stops the read; the lines before it are kept.
                    IO.File.WriteAllLines(IO.Path.Combine("App", "Site Locations"), New String() {"1 " & code, "1 short", "1 " & code})
                    ' The third line is valid but is never read.
                    Assert.Equal(New String() {code}, CodeHelper.LoadLines("Site Locations"))
                End Sub)
        End Sub

        <Fact>
        Public Sub OnlyAStrongerReadMovesATag()
            Dim tag As New TagLocation("SITE1", "TRUCK1", "C1", Read(-60))
            ' An equal RSSI of -60 is not stronger, so the tag stays at TRUCK1 and UpdateLocation
            ' returns False.
            Assert.False(tag.UpdateLocation("TRUCK2", Read(-60)))
            Assert.Equal("TRUCK1", tag.LocationLevel2)

            ' Because -55 beats -60, level 2 moves while level 1 stays, and the stronger RSSI is
            ' recorded.
            Assert.True(tag.UpdateLocation("TRUCK3", Read(-55)))
            Assert.Equal("TRUCK3", tag.LocationLevel2)
            Assert.Equal("SITE1", tag.LocationLevel1)
            Assert.Equal(-55, tag.MaxRSSI)

            ' MaxRSSI only rises, and moves nothing.
            tag.MaxRSSI = -70
            Assert.Equal(-55, tag.MaxRSSI)
            tag.MaxRSSI = -40
            Assert.Equal(-40, tag.MaxRSSI)
            Assert.Equal("TRUCK3", tag.LocationLevel2)
            ' -50 is stronger than the last move's -55 but weaker than the -40 set directly, so
            ' the move is refused.
            Assert.False(tag.UpdateLocation("TRUCK4", Read(-50)))
        End Sub

        <Fact>
        Public Sub TrailerTakesContainersOnceTrailerAndShipmentAreSet()
            Dim inv As New TrailerInv
            ' A new trailer inventory opens only its first step, the inventory date.
            Assert.True(inv.CanProcessInventoryDate)
            Assert.False(inv.CanProcessTrailerNbr)
            ' Trailer, shipment and container are given but there is no date, and that alone
            ' blocks containers.
            Assert.False(New TrailerInv("T1", "S1", "C1", Nothing).CanProcessContainers)

            ' Setting the date closes the date step and opens the trailer number; shipment and
            ' containers stay shut until their turn.
            inv.InventoryDate = Now
            Assert.True(inv.CanProcessTrailerNbr)
            Assert.False(inv.CanProcessInventoryDate)
            Assert.False(inv.CanProcessShipmentNbr)
            Assert.False(inv.CanProcessContainers)

            inv.TrailerNbr = "T1"
            Assert.True(inv.CanProcessShipmentNbr)
            Assert.False(inv.CanProcessContainers)

            inv.ShipmentNbr = "S1"
            Assert.True(inv.CanProcessContainers)
            ' The reverse case: date, shipment and container are set, but there is no trailer
            ' number.
            Assert.False(New TrailerInv(Nothing, "S1", "C1", Now).CanProcessContainers)
        End Sub

        <Fact>
        Public Sub ASiteIsTakenOnceAndTruckLocationsOnlyAfterIt()
            Dim inv As New LocationInventory
            Assert.True(inv.CanProcessContainers)
            Assert.True(inv.CanProcessLocationLevel1)
            Assert.False(inv.CanProcessLocationLevel2)

            ' Once a site is set, no second one is taken, and truck / van locations open.
            inv.CurrentLocationLevel1 = "SITE1"
            Assert.False(inv.CanProcessLocationLevel1)
            Assert.True(inv.CanProcessLocationLevel2)
            Assert.True(inv.CanProcessContainers)
        End Sub

    End Class
End Namespace
