' Runs one regime's turn-time AI pass over ocean trade houses. It first finds the sea zones next
' to the regime's own coastal hexes and the trade houses contracted to those zones. It then scores
' houses from navy contracts, neighbour links and stock holdings. With that ranking it rebalances
' credits against aux credits, may place one bid on an open navy action, and may otherwise play a
' card to request an auction or more ships. Last it may spend influence points on house policies.
' Each stage reads SimpleLists filled by the stages before it in the same call, so their order
' must stay as written, and the aux credits are written back at the end.
Imports System.Math
Partial Public Class Shadow_Strategic_AI


    Public Sub DoOceansAnalysis_MTH_Aux()
        Dim st As String
        st = "8002b_DoOceansAnalysis_MTH_Contracts"
        ' Each list slot is resolved at run time from a library name and an ID through
        ' CheckStringlistID and GetStringListByID. Later code indexes StringListObj with these
        ' slots, so a lookup that fails shows up there rather than here.
        slotRegimes = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 143, 0, 0))
        Dim capID As Integer = Val(data.StringListObj(slotRegimes).GetData(0, RegimeId, 12))
        Dim capSlot As Integer = DrawMod.TGame.HandyFunctionsObj.GetLocationByID(capID)
        Dim slotTradeHouseContract As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Trade", 253, 0, 0))
        Dim slotTradeHouseProcessBids As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Trade", 252, 0, 0))
        Dim slotNavyActions As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Navy", 556, 0, 0))
        Dim slotNavyShipGivenNotices As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Navy", 557, 0, 0))
        Dim slotTradeHouseStockActions As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Trade", 550, 0, 0))
        Dim slotTradeHouseNeighsStock As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Trade", 558, 0, 0))
        Dim slotTradeHouseReputation As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Trade", 549, 0, 0))
        Dim slotNavyAllContracts As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Navy", 555, 0, 0))
        Dim slotGEs As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 148, 0, 0))
        Dim slotCards As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 278, 0, 0))


        ' The log is cleared first so that the single WriteLog at the end holds only this pass,
        ' keyed by st.
        ai.ClearLog() : ai.AddLog("DoOceansAnalysis_MTH_Aux") : ai.AddLog("")


        Dim iZoneNeigh As Integer
        Dim validZone As Integer
        Dim value As Integer

        Dim n As Integer
        Dim y As Integer
        Dim listPos As Integer

        Dim searchX As Integer
        Dim searchY As Integer
        Dim mapWidth As Integer
        Dim mapHeight As Integer


        'Stage 1: MADE SEA ZONES

        Dim iMapZones As New AIMatrix(ai)

        ' Every map loop in this method runs from 0 To width and 0 To height inclusive, so the
        ' matrices must accept both end values.
        mapWidth = data.MapObj(0).MapWidth
        mapHeight = data.MapObj(0).MapHeight


        '#######################################################################################
        ' Region fill iMapZones with Zones
        '#######################################################################################
        Dim slot1 As Integer = data.FindLibVar("Zones", "SE_Data")
        ' maxregnr sets the upper bound of the SHQ search below. It stays 0 when no map value is
        ' positive, and then that search loop runs no times.
        Dim maxregnr As Integer = 0
        Dim r As Integer
        For searchX = 0 To mapWidth
            For searchY = 0 To mapHeight
                iMapZones.Value(searchX, searchY) = data.MapObj(0).HexObj(searchX, searchY).GetHexLibVarValue(slot1)
                If iMap.Value(searchX, searchY) > maxregnr Then
                    maxregnr = iMap.Value(searchX, searchY)
                End If
            Next
        Next

        ' find zone with SHQ
        Dim SHQzoneID As Integer = -1
        ' The loop does not stop at the first match, so SHQzoneID ends as the highest r that has
        ' an SHQ and economic level 4, or -1 when none qualifies.
        For r = 1 To maxregnr
            If islandSHQNr(r) > 0 And islandEconomicLevel(r) = 4 Then
                SHQzoneID = r
            End If
        Next


        ' iMapSea marks sea hexes with 1 and leaves land at its default. It is cloned before the
        ' expansion so that the expanded copy can be changed without touching the plain sea map.
        Dim iMapSea As New AIMatrix(DrawMod.TGame.DC2AIObj)


        'fill sea or land
        For searchX = 0 To DrawMod.TGame.Data.MapObj(0).MapWidth
            For searchY = 0 To DrawMod.TGame.Data.MapObj(0).MapHeight
                If DrawMod.TGame.HandyFunctionsObj.IsHexSea(searchX, searchY, 0) = True Then
                    iMapSea.Value(searchX, searchY) = 1
                End If

            Next
        Next

        ' Only the expanded clone is read in the coastal pass below. An own land hex is considered
        ' only where the expansion left a positive value on it.
        Dim iMapSeaExpanded As AIMatrix = iMapSea.Clone

        'expand the sea fields
        iMapSeaExpanded.ExpandValueForAnyRegime(1, -1, False)


        '#######################################################################################
        ' Sea zones bordering own hexes
        '#######################################################################################

        Dim iMapSeaJetties As New SimpleList

        ' coastHouse ends as the house of the last positive jetty zone handled below. The
        ' reputation write in that loop uses it at once.
        Dim coastHouse As Integer = 0
        Dim iModSeaZone As Integer = (100 + Val(data.StringListObj(slotTradeHouseProcessBids).GetHighestValue(0, False)))
        Dim i As Integer
        Dim regimeIdx As Integer

        ' For each own hex the expanded map marks, all six neighbours are tested. A neighbour
        ' counts only if it is on the map, is sea, and has a positive zone value. The list is
        ' keyed by zone ID, so zones touched from several own hexes share an Id.
        For searchX = 0 To DrawMod.TGame.Data.MapObj(0).MapWidth
            For searchY = 0 To DrawMod.TGame.Data.MapObj(0).MapHeight
                If iMapSeaExpanded.Value(searchX, searchY) > 0 Then
                    If data.MapObj(0).HexObj(searchX, searchY).Regime = data.Turn Then
                        For i = 1 To 6
                            Dim newCoord As Coordinate = ai.game.HandyFunctionsObj.HexNeighbour(searchX, searchY, 0, i)
                            If newCoord.onmap = True Then
                                If ai.game.HandyFunctionsObj.IsHexSea(newCoord.x, newCoord.y, 0) = True Then
                                    If iMapZones.Value(newCoord.x, newCoord.y) > 0 Then
                                        'SeaZones must be positive
                                        iMapSeaJetties.AddWeight(iMapZones.Value(newCoord.x, newCoord.y), 1, 0, 0, 0, 0, 0, True, False, False)
                                    End If

                                End If
                            End If
                        Next i
                    End If
                End If
            Next
        Next

        ' Turns jetty zones into trade houses. Column 1 of the contract list, keyed by zone ID,
        ' gives the house, and zones with house 0 are dropped. iSeaZoneList stores house as Id and
        ' zone as Data1, which is why FindData(house, 1) later returns the zone for a card play. A
        ' "comm" reputation value of 1 is set between each such house and this regime.
        Dim iSeaZoneList As New SimpleList
        For i = 0 To iMapSeaJetties.Counter
            Dim seaZoneHouse As Integer = Val(data.StringListObj(slotTradeHouseContract).GetData(0, iMapSeaJetties.Id(i), 1))
            If seaZoneHouse > 0 Then
                iSeaZoneList.AddWeight(seaZoneHouse, 1, iMapSeaJetties.Id(i), 0, 0, 0, 0, True, False, False)
                coastHouse = seaZoneHouse
                DrawMod.TGame.Data.StringListObj(slotTradeHouseReputation).SetData3(0, coastHouse, 1, RegimeId, 2, "comm", 3, 1, True)
            End If
        Next


        'Stage 2: PROCESSING TRADEHOUSE HELP

        Dim mthID As Integer
        Dim mthRegime As Integer
        Dim mthPartner As Integer
        Dim mthUser As Integer
        Dim mthSlot As Integer
        Dim LISManpower As Integer
        Dim LISSupply As Integer
        Dim LISStep As Integer
        Dim LISStepTotal As Integer
        Dim USID As Integer
        Dim creditShift As Integer
        Dim relCap As Integer
        Dim takenton As Integer
        Dim bang As Integer
        Dim newprice As Integer
        Dim thWeight As Integer
        Dim zoneID As Integer
        Dim cellText As String
        Dim logicText As String
        Dim relPartner1 As Integer
        Dim relPartner2 As Integer
        Dim relativecapCloseTalks As Integer
        Dim iAux As String

        Dim USAdd As New SimpleList
        Dim USAddOthers As New SimpleList
        Dim USAddWithReg As New SimpleList

        Dim freeCenteredUS As Integer = 0
        Dim fCUS As Integer = 0

        Dim houseOwnStock As Integer = 0


        ai.AddLog("CONTRACTS")

        ' Scans every navy contract row. Only rows with column 2 equal to 2 are used, and of those
        ' only while the round lies between column 6 and column 7 inclusive. LISStepTotal and USID
        ' hold those two rounds here. For example, columns 10 and 15 make the row count in rounds
        ' 10 through 15.
        For i = 0 To ai.game.Data.StringListObj(slotNavyAllContracts).Length

            mthRegime = Val(ai.game.Data.StringListObj(slotNavyAllContracts).Data(i, 1))
            LISStep = Val(ai.game.Data.StringListObj(slotNavyAllContracts).Data(i, 2))

            If LISStep = 2 Then
                Dim searchX1 As Integer
                Dim searchY1 As Integer
                Dim searchX2 As Integer
                Dim searchY2 As Integer

                mthID = Val(ai.game.Data.StringListObj(slotNavyAllContracts).Data(i, 0))
                searchX1 = Val(ai.game.Data.StringListObj(slotNavyAllContracts).Data(i, 3))
                searchX2 = Val(ai.game.Data.StringListObj(slotNavyAllContracts).Data(i, 4))
                searchY1 = Val(ai.game.Data.StringListObj(slotNavyAllContracts).Data(i, 8))
                searchY2 = Val(ai.game.Data.StringListObj(slotNavyAllContracts).Data(i, 9))

                LISSupply = Val(ai.game.Data.StringListObj(slotNavyAllContracts).Data(i, 10))
                LISStepTotal = Val(ai.game.Data.StringListObj(slotNavyAllContracts).Data(i, 6))
                USID = Val(ai.game.Data.StringListObj(slotNavyAllContracts).Data(i, 7))

                ' islFrom and islTo are read from iMap at the contract's two endpoints and are
                ' used only in the log line.
                If data.Round >= LISStepTotal And data.Round <= USID Then

                    Dim islFrom As Integer = iMap.Value(searchX1, searchY1)
                    Dim islTo As Integer = iMap.Value(searchX2, searchY2)

                    ai.AddLog("-RegID=" & mthRegime.ToString & " ... Contract Isl# " & islFrom.ToString & " => Isl# " & islTo.ToString & "...... " & LISSupply.ToString & " LIS contracted.")

                    ' For own contracts the supply goes straight into USAdd. The running total and
                    ' count feed the base weight that each coastal house gets below.
                    If mthRegime = RegimeId Then
                        USAdd.AddWeight(mthID, LISSupply, 0, 0, 0, 0, 0, True, False, False)
                        freeCenteredUS += LISSupply
                        fCUS += 1
                    Else

                        ' Contracts of regimes that GetRegimeByID cannot resolve (index -1) are
                        ' dropped and never enter USAddOthers.
                        regimeIdx = ai.game.HandyFunctionsObj.GetRegimeByID(mthRegime)

                        If regimeIdx > -1 Then
                            Dim rel As Integer = Val(data.StringListObj(slotRegRegKeys).GetData3(0, data.RegimeObj(data.Turn).id, 1, data.RegimeObj(regimeIdx).id, 2, "relation", 3))
                            Dim aiIntention As Integer = Val(data.StringListObj(slotRegRegKeys).GetData3(0, data.RegimeObj(data.Turn).id, 1, data.RegimeObj(regimeIdx).id, 2, "aiIntention", 3))

                            ' The lower of relation and aiIntention scales the other regime's
                            ' supply. Below 10 it is x4, below 25 x2, below 40 unchanged, below 60
                            ' a third, else a sixth. Assigning to an Integer rounds the result, so
                            ' supply 90 becomes 360 at 5 and 15 at 70.
                            Dim minRelation As Integer = Min(rel, aiIntention)
                            If minRelation < 10 Then
                                LISSupply = LISSupply * 4
                            ElseIf minRelation < 25 Then
                                LISSupply = LISSupply * 2
                            ElseIf minRelation < 40 Then
                                LISSupply = LISSupply
                            ElseIf minRelation < 60 Then
                                LISSupply = LISSupply / 3
                            Else
                                LISSupply = LISSupply / 6
                            End If

                            ' A RegimeRel of 1 cuts the weight to a third again. Supply 90 at
                            ' relation 70 thus enters USAddOthers as 5. USAddWithReg keeps the
                            ' regime ID in Data1 so that policy choice 3 can target it.
                            If data.RegimeObj(data.Turn).RegimeRel(regimeIdx) = 1 Then
                                USAddOthers.AddWeight(mthID, LISSupply / 3, 0, 0, 0, 0, 0, True, False, False)
                                USAddWithReg.AddWeight(mthID, LISSupply / 3, mthRegime, 0, 0, 0, 0, True, True, False)
                            Else
                                USAddOthers.AddWeight(mthID, LISSupply, 0, 0, 0, 0, 0, True, False, False)
                                USAddWithReg.AddWeight(mthID, LISSupply, mthRegime, 0, 0, 0, 0, True, True, False)
                            End If
                        End If
                    End If

                End If
            End If
        Next

        ' Each coastal house gets a base weight in USAdd. With own contracts it is 100 plus the
        ' mean own supply divided by 3, so 600 supply over 2 contracts gives 100 + 600 / 6 = 200.
        ' With no own contract it is a flat 50.
        For i = 0 To iSeaZoneList.Counter
            If fCUS > 0 Then
                USAdd.AddWeight(iSeaZoneList.Id(i), 100 + (freeCenteredUS / (fCUS * 3)), 0, 0, 0, 0, 0, True, False, False)
            Else
                USAdd.AddWeight(iSeaZoneList.Id(i), 50, 0, 0, 0, 0, 0, True, False, False) 'no own contract
            End If
        Next

        USAdd.SortHighSpeed()

        USAddOthers.SortHighSpeed()

        '#######################################################################################
        'LOOK FOR TRADEHOUSE LINKS BETWEEN NEIGHBOURING ZONES
        '#######################################################################################


        Dim USConnections As New SimpleList

        ' Builds links between trade houses whose zones touch. Only zone rows with column 1 equal
        ' to 2 are used, and a zone with no house (0) adds nothing. Each link is added in both
        ' directions with the partner house in Data1. Self links are skipped, so
        ' USConnections.FindWeight(a, b) is positive only for two different, neighbouring houses.
        For i = 0 To data.StringListObj(slotZones).Length
            validZone = Val(data.StringListObj(slotZones).Data(i, 1))
            If validZone = 2 Then
                value = Val(data.StringListObj(slotZones).Data(i, 0))

                'get tradehouse ID of zone
                searchX = Val(data.StringListObj(slotTraderZones).GetData(0, value, 1))

                If searchX > 0 Then

                    'get neighbour zones
                    Dim iNeighs As SimpleList = DrawMod.TGame.EventRelatedObj.helper_GetZoneNeighbourSlots(value)
                    For iZoneNeigh = 0 To iNeighs.Counter

                        'get neighbour zone id
                        searchY = Val(data.StringListObj(slotZones).Data(iNeighs.Id(iZoneNeigh), 0))

                        'get tradehouse ID of neighbour zone
                        searchY = Val(data.StringListObj(slotTraderZones).GetData(0, searchY, 1))

                        If searchY > 0 And searchX <> searchY Then
                            USConnections.AddWeight(searchX, 1, searchY, 0, 0, 0, 0, True, True, False)
                            USConnections.AddWeight(searchY, 1, searchX, 0, 0, 0, 0, True, True, False)
                        End If

                    Next iZoneNeigh
                End If
            End If
        Next


        '#######################################################################################
        'DealWith The actual bids
        '#######################################################################################

        Dim actualBids As New SimpleList
        Dim actualBidsRegime As New SimpleList

        ' Only bid rows with column 2 equal to 1 are read. For each one, actualBids gets a base
        ' entry with Data1 0, weighted by totalStock plus ownStock. It also gets one entry per
        ' "stock" reputation row of that house, with the holder regime in Data1 and the bid's
        ' column 1 in Data5.
        For i = 0 To data.StringListObj(slotTradeHouseProcessBids).Length

            mthID = Val(ai.game.Data.StringListObj(slotTradeHouseProcessBids).Data(i, 0))
            mthRegime = Val(ai.game.Data.StringListObj(slotTradeHouseProcessBids).Data(i, 1))
            LISStep = Val(ai.game.Data.StringListObj(slotTradeHouseProcessBids).Data(i, 2))

            If LISStep = 1 Then

                ' relCap, bang and takenton are reused here as ships, totalStock and ownStock.
                ' They are reassigned before their later uses.
                relCap = Val(data.StringListObj(slotTradeHouseStockActions).GetData2(0, mthID, 1, "ships", 2))
                bang = Val(data.StringListObj(slotTradeHouseStockActions).GetData2(0, mthID, 1, "totalStock", 2))
                takenton = Val(data.StringListObj(slotTradeHouseStockActions).GetData2(0, mthID, 1, "ownStock", 2))
                actualBids.AddWeight(mthID, (bang + takenton), 0, 0, 0, 0, 0, True, True, False)
                ' A house's power is its ships plus column 1 of the bid row divided by 1500 and
                ' rounded, so 3000 adds 2. Its circulating stock is stored as twice totalStock,
                ' and the share tests below compare against that doubled figure.
                searchX = relCap + CInt(mthRegime / 1500)
                actualBidsRegime.AddWeight(mthID, searchX, (bang * 2), 0, 0, 0, 0, True, False, False)

                ' Every reputation row is scanned once for each bid. Only rows whose column 2 is
                ' "stock" in any case and whose column 0 equals this house are used.
                For mthPartner = 0 To data.StringListObj(slotTradeHouseReputation).Length

                    cellText = ai.game.Data.StringListObj(slotTradeHouseReputation).Data(mthPartner, 2)

                    If cellText.ToLower = "stock" Then

                        LISSupply = Val(ai.game.Data.StringListObj(slotTradeHouseReputation).Data(mthPartner, 0))
                        USID = Val(ai.game.Data.StringListObj(slotTradeHouseReputation).Data(mthPartner, 1))

                        If LISSupply = mthID Then
                            LISManpower = Val(ai.game.Data.StringListObj(slotTradeHouseReputation).Data(mthPartner, 3))
                            actualBids.AddWeight(mthID, LISManpower, USID, 0, 0, 0, mthRegime, True, True, False)
                        End If
                    End If
                Next


            End If

        Next

        ' actualBids is ordered on Data5, while actualBidsRegime is reverse-sorted by weight. The
        ' scoring loop below reads both by search, not by position.
        actualBids.SortOnData5()
        actualBidsRegime.ReverseSortHighSpeed(False)


        '#######################################################################################
        'BANG FOR BUCK of each tradehouse
        '#######################################################################################

        Dim actualBidsOrdered As New SimpleList
        Dim bidMthID As Integer
        Dim bidPower As Integer
        Dim bidStock As Integer
        Dim ownShare As Integer
        Dim otherShare As Integer
        Dim rankOthers As Integer
        Dim rankOwn As Integer
        Dim shareRatio As Single
        Dim stockRatio As Single
        Dim seaZoneWeight As Integer

        ' Every house with a bid gets a bang-for-buck score. ownShare adds stock entries held by
        ' RegimeId, and otherShare adds entries held by any other positive regime ID. The base
        ' entries with Data1 0 are left out of both.
        For i = 0 To actualBidsRegime.Counter
            bidMthID = actualBidsRegime.Id(i)
            bidPower = actualBidsRegime.Weight(i)
            bidStock = actualBidsRegime.Data1(i)
            ownShare = 0
            otherShare = 0
            For n = 0 To actualBids.Counter
                If actualBids.Id(n) = bidMthID Then
                    If actualBids.Data1(n) = RegimeId Then
                        ownShare += actualBids.Weight(n)
                    ElseIf actualBids.Data1(n) > 0 Then
                        otherShare += actualBids.Weight(n)
                    End If
                End If
            Next
            ' Both ranks come from positions in the sorted lists. A house missing from USAddOthers
            ' gets rankOthers 1, but a house missing from USAdd gets rankOwn 0, which makes its
            ' whole score 0. A house at position 3 of USAdd gets a factor of 4.
            rankOthers = USAddOthers.FindNr(bidMthID, -1, -1, -1, -1, -1) + 2
            rankOwn = USAdd.FindNr(bidMthID, -1, -1, -1, -1, -1) + 1
            ' The +2 and +1 keep both ratios finite when shares are zero. With bidStock 40,
            ' ownShare 4 and otherShare 10, shareRatio is 6 / 11, about 0.55, and stockRatio is 40
            ' / 6, about 6.67.
            shareRatio = CSng((ownShare + 2) / (otherShare + 1))
            stockRatio = CSng(bidStock / (ownShare + 2))

            'the more stock we already own the less interesting
            If ownShare > bidStock / 2 Then stockRatio *= 0.25F
            ' The thresholds stack. Owning more than 66% of bidStock hits the first four and
            ' leaves 1/256 of the ratio, and more than 75% zeroes it. With bidStock 40, an
            ' ownShare of 21 already quarters it.
            If ownShare > bidStock * 0.55 Then stockRatio *= 0.25F
            If ownShare > bidStock * 0.6 Then stockRatio *= 0.25F
            If ownShare > bidStock * 0.66 Then stockRatio *= 0.25F
            If ownShare > bidStock * 0.75 Then stockRatio *= 0

            'others are too far ahead
            If otherShare > bidStock * 0.35 And ownShare < bidStock * 0.2 Then stockRatio *= 0.25F
            ' The "others ahead" cuts stack the same way. With bidStock 40, otherShare 20 and
            ' ownShare 9, the first two tests pass (20 > 14 and 20 > 17.2) and the third passes as
            ' well, because 9 is below 16. The ratio drops to 1/64.
            If otherShare > bidStock * 0.43 And ownShare < bidStock * 0.25 Then stockRatio *= 0.25F
            If otherShare > bidStock * 0.49 And ownShare < bidStock * 0.4 Then stockRatio *= 0.25F
            If otherShare > bidStock * 0.55 And ownShare < bidStock * 0.4 Then stockRatio *= 0

            'close race
            If ownShare > 0 And otherShare > 0 And otherShare - ownShare = 0 Then stockRatio *= 6
            ' The close-race boosts need both shares positive. Equal shares multiply by 6, and
            ' others ahead by exactly 1, 2 or 3 multiply by 4, 3 or 2. Only one of the four can
            ' apply at a time.
            If ownShare > 0 And otherShare > 0 And otherShare > ownShare And otherShare - ownShare = 1 Then stockRatio *= 4
            If ownShare > 0 And otherShare > 0 And otherShare > ownShare And otherShare - ownShare = 2 Then stockRatio *= 3
            If ownShare > 0 And otherShare > 0 And otherShare > ownShare And otherShare - ownShare = 3 Then stockRatio *= 2

            ' The final score multiplies house power by both ratios and both ranks and rounds to
            ' Integer. The sea-zone weight below comes from iSeaZoneList, and a house listed there
            ' is multiplied by that positive value.
            bidPower = CInt(bidPower * shareRatio * rankOthers * rankOwn * stockRatio)
            seaZoneWeight = iSeaZoneList.FindWeight(bidMthID, -1, -1, -1, -1, -1)
            If seaZoneWeight > 0 Then
                bidPower *= seaZoneWeight
            End If
            actualBidsOrdered.AddWeight(bidMthID, bidPower, 0, 0, 0, 0, 0, True, False, False)
        Next
        ' actualBidsOrdered is reverse-sorted by score. The cutoff and FindNr tests that follow
        ' treat low positions as the best houses.
        actualBidsOrdered.ReverseSort()

        Dim topRankCutoff As Integer
        ' Counter is the last index, -1 when empty. With 10 houses Counter is 9, so topRankCutoff is
        ' Ceiling(3) = 3 and positions 0..3 pass the cut. For Counter >= 0, topRankCutoff never exceeds
        ' Counter, so loops 0 To topRankCutoff stay inside the list.
        topRankCutoff = Ceiling(actualBidsOrdered.Counter / 3)

        ai.AddLog("")
        ai.AddLog("NAVYauxCREDITS")

        ' Credits and aux credits are kept per regime in the regime keys list. LISManpower and
        ' LISStep hold them through the rebalancing below, and both are written back before the
        ' bid stage.
        LISManpower = Val(data.StringListObj(slotRegimeKeys).GetData2(0, RegimeId, 1, "credits", 2))
        LISStep = Val(data.StringListObj(slotRegimeKeys).GetData2(0, RegimeId, 1, "navyauxcredits", 2))


        ' Rebalancing runs only when credits are at least 100. With credits 1000 and aux 700, USID
        ' is 200 + 100 = 300 and the shift is (1000 - 300) * 0.2 = 140, leaving 860 and 840. If
        ' credits are at or below USID, the shift is not positive and nothing moves.
        If LISManpower >= 100 Then
            'move part of the credits into the aux credits
            USID = 200 + LISStep / 7
            creditShift = (LISManpower - USID) * 0.2
            If creditShift > 0 Then
                LISManpower -= creditShift
                LISStep += creditShift
            End If

            'move aux credits back if they pile up
            If LISStep > 16000 And LISStep / 3 > LISManpower Then
                creditShift = LISStep / 3
                LISManpower += creditShift
                LISStep -= creditShift
            ElseIf LISStep > 11000 And LISStep / 4 > LISManpower Then
                creditShift = LISStep / 4
                LISManpower += creditShift
                LISStep -= creditShift
            ElseIf LISStep > 6000 And LISStep / 5 > LISManpower Then
                creditShift = LISStep / 5
                LISManpower += creditShift
                LISStep -= creditShift
            End If
            data.StringListObj(slotRegimeKeys).SetData2(0, RegimeId, 1, "credits", 2, LISManpower, False)
            data.StringListObj(slotRegimeKeys).SetData2(0, RegimeId, 1, "navyauxcredits", 2, LISStep, True)
        End If

        ' takenton now holds the spendable aux credits for the rest of the method. It is lowered
        ' by any bid and saved at the end.
        takenton = LISStep

        ai.AddLog("Credits: " & LISManpower.ToString)

        ai.AddLog("Aux Credits: " & LISStep.ToString)


        ' bang is read from the game keys list and only picks which re-roll branch below applies
        ' to the offered price.
        bang = Val(data.StringListObj(slotGameKeys).GetData(0, 42, 2))

        ai.AddLog("")
        ai.AddLog("ACTIONS")
        Dim bidListRegime As New SimpleList
        Dim bidDone As Boolean = False

        ' Each navy action row with column 7 equal to 1 is a candidate. Column 0 is the action,
        ' column 1 a flag tested below, column 3 the house and column 4 the base price.
        For searchX = 0 To data.StringListObj(slotNavyActions).Length
            LISStep = Val(ai.game.Data.StringListObj(slotNavyActions).Data(searchX, 7))
            If LISStep = 1 Then
                mthID = Val(ai.game.Data.StringListObj(slotNavyActions).Data(searchX, 0))
                mthPartner = Val(ai.game.Data.StringListObj(slotNavyActions).Data(searchX, 1))
                LISManpower = Val(ai.game.Data.StringListObj(slotNavyActions).Data(searchX, 2))
                LISSupply = Val(ai.game.Data.StringListObj(slotNavyActions).Data(searchX, 3))
                LISStepTotal = Val(ai.game.Data.StringListObj(slotNavyActions).Data(searchX, 4))

                ' relCap now holds the house's stock price. A cheap offer may still go through
                ' when ok is False, if it is under half of that price.
                relCap = Val(ai.game.Data.StringListObj(slotTradeHouseStockActions).GetData2(0, LISSupply, 1, "stockprice", 2))

                Dim ok As Boolean = True

                ' ok is True when the house's weight in USAdd or in USAddOthers beats a fresh
                ' random draw below 250. A house weighted 250 or more is always ok, and a house in
                ' neither list has weight 0 and is never ok.
                If USAdd.FindWeight(LISSupply, -1, -1, -1, -1, -1) > RandyNumber.Next(0, 250) Or USAddOthers.FindWeight(LISSupply, -1, -1, -1, -1, -1) > RandyNumber.Next(0, 250) Then
                    ok = True
                Else
                    ok = False
                End If

                ' And binds tighter than Or here. The action qualifies when its house is one of
                ' our coastal houses with column 1 equal to 1, or when we hold a positive "comm"
                ' value with that house.
                If iSeaZoneList.FindNr(LISSupply, -1, -1, -1, -1, -1) > -1 And mthPartner = 1 Or CInt(Val(data.StringListObj(slotTradeHouseReputation).GetData3(1, RegimeId, 0, LISSupply, 2, "comm", 3))) > 0 Then

                    newprice = LISStepTotal

                    'highest price already offered for this action
                    For listPos = 0 To data.StringListObj(slotNavyShipGivenNotices).Length
                        ' newprice rises to the highest price already given in notices for this
                        ' same action, starting from the base price. mthPartner and mthUser are
                        ' overwritten in this loop.
                        mthSlot = Val(ai.game.Data.StringListObj(slotNavyShipGivenNotices).Data(listPos, 0))

                        If mthSlot = mthID Then

                            mthPartner = Val(ai.game.Data.StringListObj(slotNavyShipGivenNotices).Data(listPos, 1))
                            mthUser = Val(ai.game.Data.StringListObj(slotNavyShipGivenNotices).Data(listPos, 2))
                            LISManpower = Val(ai.game.Data.StringListObj(slotNavyShipGivenNotices).Data(listPos, 3))
                            If LISManpower > newprice Then newprice = LISManpower

                        End If
                    Next


                    mthSlot = LISStepTotal

                    ' Half the time a price is drawn between the base and the highest notice, with
                    ' the upper bound excluded by Next. A base of 100 and a highest notice of 300
                    ' give something from 100 to 299.
                    If RandyNumber.Next(0, 100) < 50 And mthSlot < newprice Then newprice = RandyNumber.Next(mthSlot, newprice)


                    ' Depending on the game key, the price is then reset to the base with 90%,
                    ' 75%, 50% or 25% chance. Values of bang that are not 0, 10, 20 or 30 and
                    ' above keep the drawn price.
                    If bang = 0 And RandyNumber.Next(0, 100) < 90 Then
                        newprice = LISStepTotal

                    ElseIf bang = 10 And RandyNumber.Next(0, 100) < 75 Then
                        newprice = LISStepTotal

                    ElseIf bang = 20 And RandyNumber.Next(0, 100) < 50 Then
                        newprice = LISStepTotal

                    ElseIf bang >= 30 And RandyNumber.Next(0, 100) < 25 Then
                        newprice = LISStepTotal
                    End If


                    ' FindNr gives -1 for a house missing from actualBidsOrdered, which also
                    ' passes the <= topRankCutoff test. Within the list, only the top topRankCutoff + 1
                    ' positions qualify.
                    If ((ok = True And takenton > newprice) Or (ok = False And takenton > newprice And newprice < relCap / 2) Or (ok = False And takenton > newprice * 3 And takenton - newprice > 1000) Or (RandyNumber.Next(0, 100) < 20 And takenton > newprice)) AndAlso actualBidsOrdered.FindNr(LISSupply, -1, -1, -1, -1, -1) <= topRankCutoff Then

                        ' This point is reached only if a price test above passed, such as ok
                        ' False with takenton 5000 and newprice 1200, where 5000 > 3600 and 5000 -
                        ' 1200 > 1000. Priority is 100000 / price divided by the rank, with ranks
                        ' 0 and 1 both counting as 1. A price of 500 at rank 2 gives 100.
                        mthRegime = 100000 / newprice / Max(1, actualBidsOrdered.FindNr(LISSupply, -1, -1, -1, -1, -1))

                        ' A markup of 20 to 70 in steps of 10 is added, because Next(2, 8) yields
                        ' 2 to 7.
                        newprice += (RandyNumber.Next(2, 8) * 10)

                        thWeight = actualBidsOrdered.FindWeight(LISSupply, -1, -1, -1, -1, -1)

                        ' The house's share of the total bang-for-buck weight raises the price. A
                        ' weight of 800 out of 998 gives 800 / 1000 = 0.8, so the price is
                        ' multiplied by 1.5. Below 0.4 the price is left as it is.
                        If (thWeight / (actualBidsOrdered.totalWeight() + 2)) >= 0.8 Then
                            newprice *= 1.5
                            If takenton > newprice * 2 Then mthRegime *= 2 : mthUser = newprice * 1.3
                            If takenton > newprice * 4 Then mthRegime *= 3 : mthUser = newprice * 1.8
                            If takenton > newprice * 8 Then mthRegime *= 3 : mthUser = newprice * 1.8
                        ElseIf (thWeight / (actualBidsOrdered.totalWeight() + 2)) >= 0.6 Then
                            newprice *= 1.25
                            If takenton > newprice * 2 Then mthRegime *= 2 : mthUser = newprice * 1.2
                            If takenton > newprice * 4 Then mthRegime *= 3 : mthUser = newprice * 1.3
                            If takenton > newprice * 8 Then mthRegime *= 3 : mthUser = newprice * 1.5

                        ElseIf (thWeight / (actualBidsOrdered.totalWeight() + 2)) >= 0.4 Then
                            newprice *= 1.1

                            If takenton > newprice * 2 Then mthRegime *= 1 : mthUser = newprice * 1.1
                            If takenton > newprice * 4 Then mthRegime *= 2 : mthUser = newprice * 1.25
                            If takenton > newprice * 8 Then mthRegime *= 2 : mthUser = newprice * 1.35

                        End If

                        ' The price is capped at the available aux credits before the final
                        ' markup. That cap also makes the markup tests below compare against the
                        ' capped value.
                        If newprice > takenton Then newprice = takenton

                        ' Each test that passes overwrites mthUser and doubles the priority. With
                        ' takenton 10000 and price 1000, all four pass, so the price becomes 1400
                        ' and the priority is multiplied by 16.
                        mthUser = newprice

                        If takenton > newprice * 1.5 Then mthRegime *= 2 : mthUser = newprice * 1.1
                        If takenton > newprice * 2 Then mthRegime *= 2 : mthUser = newprice * 1.2
                        If takenton > newprice * 4 Then mthRegime *= 2 : mthUser = newprice * 1.3
                        If takenton > newprice * 8 Then mthRegime *= 2 : mthUser = newprice * 1.4

                        newprice = mthUser

                        If newprice > takenton Then newprice = takenton

                        ' Each qualifying action adds a candidate with the priority as weight, the
                        ' price in Data1 and the house in Data2.
                        bidListRegime.AddWeight(mthID, mthRegime, newprice, LISSupply, 0, 0, 0, True, False, False)

                    End If

                End If

            End If
        Next searchX


        ' At most one bid is made per call: the candidate at index 0 after the sort. Its notice
        ' row holds the action, "2", this regime and the price, and the price is taken off the
        ' spendable aux credits.
        If bidListRegime.Counter > -1 Then
            bidListRegime.ReverseSortHighSpeed(False)
            mthID = bidListRegime.Id(0)
            ai.game.Data.StringListObj(slotNavyShipGivenNotices).AddRowWithData(mthID.ToString, "2", RegimeId.ToString, bidListRegime.Data1(0).ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
            takenton = takenton - bidListRegime.Data1(0)
            bidDone = True
            ai.AddLog("Made a bid of " + bidListRegime.Data1(0).ToString + " crd on MTH # " + bidListRegime.Data2(0).ToString)

        End If


        '#######################################################################################
        'Request Shortage Trade Houses
        '#######################################################################################


        Dim reqChance As Integer = 33
        ' The chance of asking for an auction grows with spare aux credits: 33%, then 50%, then
        ' 75%, and 200 past 15000, which always passes a draw below 100.
        If takenton > 7000 Then reqChance = 50
        If takenton > 11000 Then reqChance = 75
        If takenton > 15000 Then reqChance = 200

        Dim reqID As Integer
        ' The request runs only if there are ranked houses and no bid was placed this call. Spare
        ' credits must also beat 800 plus a random amount up to 1599.
        If actualBidsOrdered.Counter > -1 And bidDone = False And takenton > 800 + RandyNumber.Next(0, 1600) And RandyNumber.Next(0, 100) < reqChance Then


            ' Only positions 0 to topRankCutoff of the ranking are tried. Only houses that map to
            ' a positive zone through iSeaZoneList can be targeted, and the first card played
            ' stops further houses.
            For listPos = 0 To topRankCutoff
                reqID = actualBidsOrdered.Id(listPos)
                zoneID = iSeaZoneList.FindData(actualBidsOrdered.Id(listPos), 1)
                If zoneID > 0 And bidDone = False Then

                    freeCenteredUS = 0
                    fCUS = 0
                    houseOwnStock = 0


                    ' For this house, freeCenteredUS, fCUS and houseOwnStock are reused to sum our
                    ' stock, other regimes' stock and the Data1-0 base entries.
                    For n = 0 To actualBids.Counter

                        If actualBids.Id(n) = reqID Then
                            If actualBids.Data1(n) = RegimeId Then
                                freeCenteredUS += actualBids.Weight(n)
                            ElseIf actualBids.Data1(n) > 0 Then
                                fCUS += actualBids.Weight(n)
                            Else
                                houseOwnStock += actualBids.Weight(n)
                            End If
                        End If

                    Next


                    ' Besides the weight-versus-draw test against 500, the request needs others to
                    ' hold more than twice our stock, or the base entries more than three times
                    ' it. With others 10 and own 4, 5 > 4 passes.
                    If (USAdd.FindWeight(actualBidsOrdered.Id(listPos), -1, -1, -1, -1, -1) > RandyNumber.Next(0, 500) Or USAddOthers.FindWeight(actualBidsOrdered.Id(listPos), -1, -1, -1, -1, -1) > RandyNumber.Next(0, 500)) AndAlso (fCUS / 2 > freeCenteredUS Or houseOwnStock / 3 > freeCenteredUS) Then

                        ' The card is found by a marker in column 0 and played by running its
                        ' column 2 logic. The zone and regime are passed first through the flag
                        ' instructions. Logic text of one character or less is skipped.
                        For i = 0 To data.StringListObj(slotCards).Length
                            cellText = data.StringListObj(slotCards).Data(i, 0)
                            If InStr(cellText, "[100409]") > 0 Then

                                logicText = data.StringListObj(slotCards).Data(i, 2)

                                If logicText.Length > 1 Then
                                    data.StringListObj(slotFlagInstructions).SetData(0, "ZONEID", 1, zoneID, True)
                                    data.StringListObj(slotFlagInstructions).SetData(0, "REGIMEID", 1, RegimeId, True)
                                    DrawMod.TGame.EventRelatedObj.ExecSetLogic(data.StringListObj(slotFlags).ID, data.StringListObj(slotFlagInstructions).ID, logicText, 0, "")

                                    bidDone = True

                                    ai.AddLog("Played card on MTH # " + reqID.ToString + " to REQUEST AUCTION.")

                                End If


                            End If
                        Next i

                    End If

                End If
            Next
        End If



        '#######################################################################################
        'Mandatory Supply Shortage Trade Houses
        'Case when nothing else works
        '#######################################################################################

        Dim shortID As Integer
        ' As a fallback, with no bid or card yet and more than 4000 spare aux credits, a card
        ' asking for more ships may be played on one of the top coastal houses.
        If bidDone = False And takenton > 4000 Then
            If actualBidsOrdered.Counter > -1 And bidDone = False Then
                freeCenteredUS = 0
                fCUS = 0

                For listPos = 0 To topRankCutoff
                    shortID = actualBidsOrdered.Id(listPos)
                    zoneID = iSeaZoneList.FindData(shortID, 1)
                    If zoneID > 0 Then
                        freeCenteredUS = 0
                        fCUS = 0

                        For n = 0 To actualBids.Counter

                            If actualBids.Id(n) = shortID Then
                                If actualBids.Data1(n) = RegimeId Then
                                    freeCenteredUS += actualBids.Weight(n)
                                ElseIf actualBids.Data1(n) > 0 Then
                                    fCUS += actualBids.Weight(n)
                                End If
                            End If
                        Next

                        ' This path needs us to lead the house's stock clearly. Own 10 and others
                        ' 6 pass, since 10 > Ceiling(3) and 10 - 6 > 2.
                        If freeCenteredUS > Ceiling(fCUS / 2) And freeCenteredUS - fCUS > 2 Then
                            ' The shortage factor sets the chance: 5 and up gives 101, which
                            ' always passes a draw below 100, then 80, 50 and 33, and 20 below 1.
                            newprice = iTradeHouseShipShortageFactor(shortID)
                            If newprice >= 5 Then
                                reqChance = 101
                            ElseIf newprice >= 4 Then
                                reqChance = 80
                            ElseIf newprice >= 2 Then
                                reqChance = 50
                            ElseIf newprice >= 1 Then
                                reqChance = 33
                            Else
                                reqChance = 20
                            End If
                            ' This card is found by comparing the numeric value of column 0 with
                            ' one ID, unlike the text search used for the request card above.
                            If RandyNumber.Next(0, 100) < reqChance Then

                                For i = 0 To data.StringListObj(slotCards).Length
                                    mthID = Val(data.StringListObj(slotCards).Data(i, 0))

                                    If mthID = 100406 Then
                                        logicText = data.StringListObj(slotCards).Data(i, 2)

                                        If logicText.Length > 1 Then
                                            data.StringListObj(slotFlagInstructions).SetData(0, "ZONEID", 1, zoneID, True)
                                            data.StringListObj(slotFlagInstructions).SetData(0, "REGIMEID", 1, RegimeId, True)
                                            DrawMod.TGame.EventRelatedObj.ExecSetLogic(data.StringListObj(slotFlags).ID, data.StringListObj(slotFlagInstructions).ID, logicText, 0, "")

                                            bidDone = True

                                            ai.AddLog("Played card on MTH # " + shortID.ToString + " to GIVE MORE SHIPS.")
                                        End If
                                    End If
                                Next i
                            End If
                        End If
                    End If
                Next
            End If
        End If


        '#######################################################################################
        'Influence policies in the trade houses
        '#######################################################################################

        Dim GrantInfluenceinBid As Boolean = False

        Dim iSLX As SimpleList
        Dim iSLY As SimpleList


        'influence threshold
        Dim seededRandom As New Random(CInt(data.GameID / 100) + mthID * 1233)
        ' mthID holds whatever the stages above last stored in it, so the seed, and with it the
        ' threshold, follows both the game ID and that value. The threshold falls in 10 to 39, and
        ' a third of the time 40 is added, giving 50 to 79.
        Dim influenceThreshold As Integer = seededRandom.Next(10, 40)
        If seededRandom.Next(0, 100) < 33 Then influenceThreshold += 40

        ' USchoice starts at 1 to 5. A choice that acts on nothing passes on to the next one, and
        ' 6 is reached only that way. USchoice and GrantInfluenceinBid are not reset between
        ' houses, so later houses start where earlier ones stopped.
        Dim USchoice As Integer = RandyNumber.Next(1, 6)
        ' Only ranked houses where actualBids has a positive weight for RegimeId are handled.
        ' Action also needs our influence points in the house to exceed the threshold.
        For i = 0 To actualBidsOrdered.Counter
            mthID = actualBidsOrdered.Id(i)
            If actualBids.FindWeight(mthID, RegimeId, -1, -1, -1, -1) > 0 Then
                mthRegime = Val(data.StringListObj(slotTradeHouseReputation).GetData3(0, mthID, 1, RegimeId, 2, "influencePoints", 3))

                If mthRegime > influenceThreshold Then
                    relPartner1 = Val(data.StringListObj(slotTradeHouseReputation).GetData3(0, mthID, 1, RegimeId, 2, "relation", 3))

                    relPartner2 = Val(data.StringListObj(slotTradeHouseReputation).GetData3(0, mthID, 1, RegimeId, 2, "piracy", 3))

                    ' And binds tighter than Or. Choice 1 acts on a coin flip or a relation below
                    ' -10, but a relation below -20 enters this block whatever USchoice is.
                    If (RandyNumber.Next(0, 100) < 50 Or relPartner1 < -10) And USchoice = 1 Or relPartner1 < -20 Then

                        ' Support needs a draw below 85 to beat relation + 50 and a second draw
                        ' above 50. At relation 20 the first passes 14 times in 85, and at
                        ' relation 35 or above it never passes.
                        If RandyNumber.Next(0, 85) > relPartner1 + 50 And RandyNumber.Next(0, 100) > 50 Then
                            DrawMod.TGame.EditObj.UDSClearInput()

                            DrawMod.TGame.EditObj.UDSAddInput("POLICY_SUPPORT", "1")

                            ' Every policy here passes half the influence points as the slider,
                            ' rounded by CInt. Midpoints round to even, so 61 gives 30.
                            DrawMod.TGame.EditObj.UDSAddInput("POLICY_SLIDER", CInt(mthRegime / 2).ToString)

                            DrawMod.TGame.EditObj.UDSAddInput("POLICY_STEP", "2")

                            DrawMod.TGame.EditObj.UDSAddInput("POLICY_INFLUENCE", "1")
                            DrawMod.TGame.EditObj.UDSAddInput("INSTANCE1ID", mthID.ToString)

                            DrawMod.TGame.EventRelatedObj.ExecHardcodedDecision_MTH_Policy(1)
                            DrawMod.TGame.EventRelatedObj.IO_AddClear()

                            GrantInfluenceinBid = True

                        End If


                        ' The piracy-discouraging policy needs two draws under piracy + 50 and a
                        ' draw below 110 to beat the current round. From round 110 on it can never
                        ' fire.
                        If GrantInfluenceinBid = False And RandyNumber.Next(0, 100) < relPartner2 + 50 And RandyNumber.Next(0, 100) < relPartner2 + 50 And RandyNumber.Next(0, 110) > data.Round Then

                            ' suppress piracy against us in this tradehouse
                            DrawMod.TGame.EditObj.UDSClearInput()

                            DrawMod.TGame.EditObj.UDSAddInput("POLICY_DISCOURAGE_PIRACY" + RegimeId.ToString, "1")

                            DrawMod.TGame.EditObj.UDSAddInput("POLICY_SLIDER", CInt(mthRegime / 2).ToString)

                            DrawMod.TGame.EditObj.UDSAddInput("POLICY_STEP", "2")

                            DrawMod.TGame.EditObj.UDSAddInput("POLICY_INFLUENCE", "1")
                            DrawMod.TGame.EditObj.UDSAddInput("INSTANCE1ID", mthID.ToString)
                            DrawMod.TGame.EventRelatedObj.ExecHardcodedDecision_MTH_Policy(1)
                            DrawMod.TGame.EventRelatedObj.IO_AddClear()

                            GrantInfluenceinBid = True

                        End If
                    End If


                    If GrantInfluenceinBid = False And USchoice = 1 Then
                        'one of the other choices
                        USchoice = RandyNumber.Next(2, 6)
                    End If


                    If GrantInfluenceinBid = False And USchoice = 2 Then

                        ' Choice 2 walks a sorted copy of actualBids, so the shared list keeps its
                        ' order. For other regimes holding stock in this house, a relation below
                        ' 50 with a coin flip leads to a beware-regime policy.
                        iSLX = actualBids.Clone

                        iSLX.ReverseSortHighSpeed(False)

                        For y = 0 To iSLX.Counter
                            If iSLX.Id(y) = mthID AndAlso iSLX.Data1(y) <> RegimeId And iSLX.Data1(y) > 0 Then

                                relPartner2 = Val(data.StringListObj(slotRegRegKeys).GetData3(0, iSLX.Data1(y), 1, RegimeId, 2, "relation", 3))

                                relativecapCloseTalks = Val(data.StringListObj(slotTradeHouseReputation).GetData3(0, mthID, 1, RegimeId, 2, "piracy", 3))

                                If relPartner2 < 50 And RandyNumber.Next(0, 100) > 50 Then
                                    ' A draw from 0 to 64 at or below the holder's relation skips
                                    ' that holder. It does not go on to the piracy test below.
                                    If RandyNumber.Next(0, 65) <= relPartner2 Then
                                        'Not corrupted, but "bypassed decision - keep going"
                                        Continue For
                                    End If

                                    DrawMod.TGame.EditObj.UDSClearInput()

                                    DrawMod.TGame.EditObj.UDSAddInput("POLICY_BEWARE_REGIME" + iSLX.Data1(y).ToString, "1")

                                    DrawMod.TGame.EditObj.UDSAddInput("POLICY_SLIDER", CInt(mthRegime / 2).ToString)

                                    DrawMod.TGame.EditObj.UDSAddInput("POLICY_STEP", "2")

                                    DrawMod.TGame.EditObj.UDSAddInput("POLICY_INFLUENCE", "1")

                                    DrawMod.TGame.EditObj.UDSAddInput("INSTANCE1ID", mthID.ToString)
                                    DrawMod.TGame.EventRelatedObj.ExecHardcodedDecision_MTH_Policy(1)
                                    DrawMod.TGame.EventRelatedObj.IO_AddClear()

                                    GrantInfluenceinBid = True

                                    Exit For

                                End If


                                ' If no beware policy was set, encouraging piracy needs a draw
                                ' below 80 over the relation, a draw above 66, our piracy value in
                                ' the house of 50 or less, and a draw below 80 over the round.
                                If RandyNumber.Next(0, 80) > relPartner2 And RandyNumber.Next(0, 100) > 66 And relativecapCloseTalks <= 50 And RandyNumber.Next(0, 80) > data.Round Then

                                    DrawMod.TGame.EditObj.UDSClearInput()

                                    DrawMod.TGame.EditObj.UDSAddInput("POLICY_ENCOURAGE_PIRACY" + iSLX.Data1(y).ToString, "1")

                                    DrawMod.TGame.EditObj.UDSAddInput("POLICY_SLIDER", CInt(mthRegime / 2).ToString)

                                    DrawMod.TGame.EditObj.UDSAddInput("POLICY_STEP", "2")

                                    DrawMod.TGame.EditObj.UDSAddInput("POLICY_INFLUENCE", "1")

                                    DrawMod.TGame.EditObj.UDSAddInput("INSTANCE1ID", mthID.ToString)
                                    DrawMod.TGame.EventRelatedObj.ExecHardcodedDecision_MTH_Policy(1)
                                    DrawMod.TGame.EventRelatedObj.IO_AddClear()

                                    GrantInfluenceinBid = True

                                    Exit For

                                End If

                            End If
                        Next

                        If GrantInfluenceinBid = False And USchoice = 2 Then
                            USchoice = 3
                        End If
                    End If

                    If GrantInfluenceinBid = False And USchoice = 3 Then

                        iSLY = USAddWithReg.Clone

                        iSLY.ReverseSortHighSpeed(False)
                        For y = 0 To iSLY.Counter
                            ' Choice 3 targets other regimes whose contract weight for this house
                            ' in USAddWithReg is above 500. Those weights were already scaled by
                            ' relation, so only large supplies from regimes with weak relations
                            ' reach it.
                            If iSLY.Id(y) = mthID AndAlso iSLY.Data1(y) <> RegimeId And iSLY.Weight(y) > 500 Then


                                relPartner2 = Val(data.StringListObj(slotRegRegKeys).GetData3(0, iSLY.Data1(y), 1, RegimeId, 2, "relation", 3))


                                If relPartner2 < 50 And RandyNumber.Next(0, 100) > 50 Then

                                    If RandyNumber.Next(0, 65) > relPartner2 Then

                                        DrawMod.TGame.EditObj.UDSClearInput()

                                        DrawMod.TGame.EditObj.UDSAddInput("POLICY_BEWARE_REGIME" + iSLY.Data1(y).ToString, "1")

                                        DrawMod.TGame.EditObj.UDSAddInput("POLICY_SLIDER", CInt(mthRegime / 2).ToString)

                                        DrawMod.TGame.EditObj.UDSAddInput("POLICY_STEP", "2")

                                        DrawMod.TGame.EditObj.UDSAddInput("POLICY_INFLUENCE", "1")

                                        DrawMod.TGame.EditObj.UDSAddInput("INSTANCE1ID", mthID.ToString)
                                        DrawMod.TGame.EventRelatedObj.ExecHardcodedDecision_MTH_Policy(1)
                                        DrawMod.TGame.EventRelatedObj.IO_AddClear()

                                        GrantInfluenceinBid = True

                                        Exit For
                                    End If

                                End If

                            End If
                        Next


                        If GrantInfluenceinBid = False And USchoice = 3 Then
                            USchoice = 4
                        End If
                    End If


                    ' Choice 4 runs only a quarter of the time and only while a draw below 100
                    ' beats the round. It then looks at other regimes whose column 1 is 1 and
                    ' which pass the hardcoded check for this house.
                    If USchoice = 4 And GrantInfluenceinBid = False And RandyNumber.Next(0, 100) < 25 And RandyNumber.Next(0, 100) > data.Round Then

                        For y = 0 To data.StringListObj(slotRegimes).Length
                            relPartner1 = Val(data.StringListObj(slotRegimes).Data(y, 0))
                            relPartner2 = Val(data.StringListObj(slotRegimes).Data(y, 1))

                            If relPartner1 <> RegimeId AndAlso relPartner2 = 1 AndAlso DrawMod.TGame.EventRelatedObj.checkHardcodedIF(42, mthID, relPartner1, 1) > 0 Then

                                ' Victory scores are compared in tenths. With theirs at 150 and
                                ' ours at 200, 15 - 20 + 10 = 5, so a draw from 0 to 19 passes 5
                                ' times in 20. A regime with 30 or more still has a 10% side
                                ' chance.
                                relativecapCloseTalks = Val(data.StringListObj(slotRegimeKeys).GetData2(0, relPartner1, 1, "victoryScore", 2)) / 10

                                USID = Val(data.StringListObj(slotRegimeKeys).GetData2(0, RegimeId, 1, "victoryScore", 2)) / 10

                                If RandyNumber.Next(0, 20) < relativecapCloseTalks - USID + 10 Or (relativecapCloseTalks >= 3 And RandyNumber.Next(0, 100) < 10) Then

                                    relPartner2 = Val(data.StringListObj(slotRegRegKeys).GetData3(0, relPartner1, 1, RegimeId, 2, "relation", 3))

                                    mthSlot = Val(data.StringListObj(slotTradeHouseReputation).GetData3(0, mthID, 1, relPartner1, 2, "piracy", 3))

                                    ' Piracy is encouraged against that regime only if a draw from
                                    ' 50 to 89 beats its relation with us and its piracy in this
                                    ' house is below a draw from 20 to 51.
                                    If RandyNumber.Next(50, 90) > relPartner2 And mthSlot < RandyNumber.Next(20, 52) Then

                                        DrawMod.TGame.EditObj.UDSClearInput()

                                        DrawMod.TGame.EditObj.UDSAddInput("POLICY_ENCOURAGE_PIRACY" + (relPartner1).ToString, "1")

                                        DrawMod.TGame.EditObj.UDSAddInput("POLICY_SLIDER", CInt(mthRegime / 2).ToString)

                                        DrawMod.TGame.EditObj.UDSAddInput("POLICY_STEP", "2")

                                        DrawMod.TGame.EditObj.UDSAddInput("POLICY_INFLUENCE", "1")

                                        DrawMod.TGame.EditObj.UDSAddInput("INSTANCE1ID", mthID.ToString)
                                        DrawMod.TGame.EventRelatedObj.ExecHardcodedDecision_MTH_Policy(1)
                                        DrawMod.TGame.EventRelatedObj.IO_AddClear()

                                        GrantInfluenceinBid = True

                                        Exit For

                                    End If
                                End If


                            End If
                        Next

                        If GrantInfluenceinBid = False And USchoice = 4 Then
                            USchoice = 5
                        End If
                    End If


                    If GrantInfluenceinBid = False And USchoice = 5 Then

                        iSLX = USAddOthers.Clone

                        iSLX.ReverseSortHighSpeed(False)

                        ' Choice 5 looks at neighbour houses from a sorted copy of USAddOthers. A
                        ' target must differ from this house, be missing from both the ranking and
                        ' USAdd, and be linked in USConnections.
                        For y = 0 To iSLX.Counter

                            If iSLX.Id(y) <> mthID And actualBidsOrdered.FindNr(iSLX.Id(y), -1, -1, -1, -1, -1) = -1 And USAdd.FindNr(iSLX.Id(y), -1, -1, -1, -1, -1) = -1 And USConnections.FindWeight(mthID, iSLX.Id(y), -1, -1, -1, -1) > 0 Then
                                iSLY = actualBids.Clone

                                iSLY.ReverseSortHighSpeed(False)

                                ' Holders are walked in sorted order, and entries with Data1 0 are
                                ' skipped. The walk ends at the first entry for the target house
                                ' or for our own regime, so only holders before that point are
                                ' tried.
                                For listPos = 0 To iSLY.Counter
                                    If iSLY.Data1(listPos) > 0 Then

                                        If iSLY.Id(listPos) = iSLX.Id(y) OrElse iSLY.Data1(listPos) = RegimeId Then
                                            Exit For
                                        End If
                                        relPartner2 = Val(data.StringListObj(slotRegRegKeys).GetData3(0, iSLY.Data1(listPos), 1, RegimeId, 2, "relation", 3))

                                        USID = Val(data.StringListObj(slotTradeHouseNeighsStock).GetData3(0, mthID, 1, iSLX.Id(y), 2, "relation", 3))

                                        ' Beware-house needs the holder's relation below 50, the
                                        ' neighbour-stock relation above 10, a draw below 65 over
                                        ' the holder relation and a draw below 50 under the
                                        ' neighbour-stock relation. These two policies use 0.8 of
                                        ' the influence points as the slider, not half.
                                        If relPartner2 < 50 And USID > 10 AndAlso RandyNumber.Next(0, 65) > relPartner2 And RandyNumber.Next(0, 50) < USID Then

                                            DrawMod.TGame.EditObj.UDSClearInput()

                                            DrawMod.TGame.EditObj.UDSAddInput("POLICY_BEWARE_MTH" + iSLX.Id(y).ToString, "1")

                                            DrawMod.TGame.EditObj.UDSAddInput("POLICY_SLIDER", CInt(mthRegime * 0.8).ToString)

                                            DrawMod.TGame.EditObj.UDSAddInput("POLICY_STEP", "2")

                                            DrawMod.TGame.EditObj.UDSAddInput("POLICY_INFLUENCE", "1")

                                            DrawMod.TGame.EditObj.UDSAddInput("INSTANCE1ID", mthID.ToString)
                                            DrawMod.TGame.EventRelatedObj.ExecHardcodedDecision_MTH_Policy(1)
                                            DrawMod.TGame.EventRelatedObj.IO_AddClear()

                                            GrantInfluenceinBid = True

                                            Exit For
                                        End If

                                    End If
                                Next
                                If GrantInfluenceinBid = True Then Exit For

                            End If
                        Next

                        If GrantInfluenceinBid = False And USchoice = 5 Then
                            USchoice = 6

                        End If
                    End If

                    If GrantInfluenceinBid = False And USchoice = 6 Then

                        iSLX = USAddOthers.Clone


                        iSLX.ReverseSortHighSpeed(False)

                        ' Choice 6 also targets linked houses in USAddOthers. A house also in
                        ' USAdd is skipped when its other weight is under twice its own weight, so
                        ' 150 against 100 is skipped and 250 is not.
                        For y = 0 To iSLX.Counter

                            If iSLX.Id(y) <> mthID Then

                                relativecapCloseTalks = 1
                                If USAdd.FindNr(iSLX.Id(y), -1, -1, -1, -1, -1) > -1 Then

                                    If iSLX.Weight(y) < (USAdd.FindWeight(iSLX.Id(y), -1, -1, -1, -1, -1) * 2) Then
                                        relativecapCloseTalks = 0
                                    Else
                                        relativecapCloseTalks = 1
                                    End If
                                End If

                                If relativecapCloseTalks = 1 And USConnections.FindWeight(mthID, iSLX.Id(y), -1, -1, -1, -1) > 0 Then

                                    mthPartner = Val(data.StringListObj(slotTradeHouseNeighsStock).GetData3(0, mthID, 1, iSLX.Id(y), 2, "relation", 3))

                                    freeCenteredUS = Val(data.StringListObj(slotTradeHouseStockActions).GetData2(0, mthID, 1, "ships", 2))

                                    mthUser = Val(data.StringListObj(slotTradeHouseStockActions).GetData2(0, iSLX.Id(y), 1, "ships", 2))

                                    ' The beware policy needs the neighbour-stock relation above
                                    ' -30, our house's ships times 1.25 above the target's ships,
                                    ' and a draw below 65 under relation + 50. From relation 15
                                    ' on, that draw always passes.
                                    If mthPartner > -30 And freeCenteredUS * 1.25 > mthUser AndAlso RandyNumber.Next(0, 65) < mthPartner + 50 Then

                                        DrawMod.TGame.EditObj.UDSClearInput()

                                        DrawMod.TGame.EditObj.UDSAddInput("POLICY_BEWARE_MTH" + iSLX.Id(y).ToString, "1")

                                        DrawMod.TGame.EditObj.UDSAddInput("POLICY_SLIDER", CInt(mthRegime * 0.8).ToString)

                                        DrawMod.TGame.EditObj.UDSAddInput("POLICY_STEP", "2")

                                        DrawMod.TGame.EditObj.UDSAddInput("POLICY_INFLUENCE", "1")

                                        DrawMod.TGame.EditObj.UDSAddInput("INSTANCE1ID", mthID.ToString)
                                        DrawMod.TGame.EventRelatedObj.ExecHardcodedDecision_MTH_Policy(1)
                                        DrawMod.TGame.EventRelatedObj.IO_AddClear()
                                        GrantInfluenceinBid = True

                                        Exit For

                                    End If
                                End If

                            End If
                        Next


                    End If
                End If
            End If
        Next


        ' Saves the aux credits after any bid deduction. The value written during rebalancing is
        ' replaced, and this write also runs when credits were below 100.
        data.StringListObj(slotRegimeKeys).SetData2(0, RegimeId, 1, "navyauxcredits", 2, takenton, False)

        ai.AddLog("")
        ai.AddLog("BANG-FOR-BUCK LIST (bangLine=" + topRankCutoff.ToString + ")")
        ' The log lines after this point only report the lists built above and change no game
        ' data.
        For listPos = 0 To actualBidsOrdered.Counter
            ai.AddLog("MTH #" + actualBidsOrdered.Id(listPos).ToString + " = " + actualBidsOrdered.Weight(listPos).ToString + " pts")
        Next

        ai.AddLog("")
        ai.AddLog("FRIENDLY TRADEHOUSES")
        For listPos = 0 To USAdd.Counter
            ai.AddLog("MTH #" + USAdd.Id(listPos).ToString + " = " + USAdd.Weight(listPos).ToString + " pts")
        Next

        ai.AddLog("")
        ai.AddLog("ENEMY TRADEHOUSES")
        For n = 0 To USAddOthers.Counter
            ai.AddLog("MTH #" + USAddOthers.Id(n).ToString + " = " + USAddOthers.Weight(n).ToString + " pts")
        Next

        ai.AddLog("")
        ai.AddLog("TRADEHOUSE POWER + STOCK OWNERS")
        For n = 0 To actualBidsRegime.Counter
            ai.AddLog("MTH #" + actualBidsRegime.Id(n).ToString + " ... Power = " + actualBidsRegime.Weight(n).ToString + " ... Stock Circulating = " + actualBidsRegime.Data1(n).ToString)
            For y = 0 To actualBids.Counter
                If actualBids.Id(y) = actualBidsRegime.Id(n) Then
                    mthRegime = actualBids.Data1(y)
                    ' Entries with Data1 below 1 are the base entries and show as own stock. Other
                    ' holders are named through GetRegimeByID.
                    If mthRegime < 1 Then
                        iAux = "Own Stock"
                    Else
                        regimeIdx = ai.game.HandyFunctionsObj.GetRegimeByID(mthRegime)
                        iAux = data.RegimeObj(regimeIdx).Name & " Stock"
                    End If
                    ai.AddLog(iAux & " = " & actualBids.Weight(y).ToString)
                End If
            Next
        Next
        ' The log collected since ClearLog is written under the name held in st.
        ai.WriteLog(st)

    End Sub

End Class
