Imports System.Reflection
Imports CW1

''' <summary>The home screen's job: heroes, their cards, and the licence gating of each card.</summary>
Public Class HomeScreenTests

    Private Shared Function CallPrivate(target As Object, name As String, ParamArray args() As Object) As Object
        Return GetType(FormMain).GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(target, args)
    End Function

    Private Shared Function Cards(home As FormMain) As List(Of (Item As FormMain.MenuItemDefinition, Card As ClassRemoteControlV2RigButton))
        Return CType(GetType(FormMain).GetField("_featureCards", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(home),
                     List(Of (Item As FormMain.MenuItemDefinition, Card As ClassRemoteControlV2RigButton)))
    End Function

    ''' <summary>The real constructor's card list: the home view shows the heroes, a hero its groups' cards.</summary>
    <Fact>
    Public Sub HomeShowsHeroesAndAHeroItsCards()
        Using home As New FormMain()
            CallPrivate(home, "BuildHomeTiles")
            Dim heroes = home.FlowLayoutCards.Controls.OfType(Of ClassRemoteControlV2RigButton)().Select(Function(b) b.Caption).ToList()
            Assert.Equal({"REMOTE WORLD", "CW WORLD", "OPERATE", "SETTINGS", "ABOUT", "EXIT"}, heroes)

            CallPrivate(home, "ShowHero", "CW WORLD")
            Dim titles = Cards(home).Select(Function(c) c.Item.Title).ToList()
            Assert.Contains("Morse Trainer", titles)
            Assert.Contains("DX Arena", titles)
            Assert.DoesNotContain("Remote Station", titles)
        End Using
    End Sub

    ''' <summary>Without a licence CW WORLD's cards are locked but DX Arena; competition mode opens them all.</summary>
    <Fact>
    Public Sub LockedCardsFollowTheLicence()
        Dim savedMode = ClassGeneralSettingsStore.CompetitionModeEnabled
        Using home As New FormMain()
            Try
                ClassGeneralSettingsStore.CompetitionModeEnabled = False
                Assert.False(ClassLicenseService.Instance.HasCW)
                CallPrivate(home, "ShowHero", "CW WORLD")
                Dim locked = Cards(home).ToDictionary(Function(c) c.Item.Title, Function(c) CBool(CallPrivate(home, "IsMenuItemLocked", c.Item)))
                Assert.True(locked("Morse Trainer"))
                Assert.False(locked("DX Arena"))
                Assert.StartsWith("LOCKED", Cards(home).First(Function(c) c.Item.Title = "Morse Trainer").Card.SubCaption)

                ClassGeneralSettingsStore.CompetitionModeEnabled = True
                Assert.False(CBool(CallPrivate(home, "IsMenuItemLocked", Cards(home).First(Function(c) c.Item.Title = "Morse Trainer").Item)))
            Finally
                ClassGeneralSettingsStore.CompetitionModeEnabled = savedMode
            End Try
        End Using
    End Sub

    ''' <summary>Settings → Network Box opens the Network Box: the Standalone Box scenarios only, the station and operator roles closed.</summary>
    <Fact>
    Public Sub NetworkBoxOpensTheStandaloneBoxScenariosOnly()
        Using home As New FormMain()
            CallPrivate(home, "OpenFormNetworkBox")
            Using box = DirectCast(GetType(FormMain).GetField("formNetworkBox", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(home), FormCwLink)
                Assert.Equal("Network Box", box.Text)
                Assert.Equal({"Standalone Box — Host", "Standalone Box — Operator"}, box.CmbScenario.Items.Cast(Of String)().ToArray())
                Assert.False(box.RbSetupStation.Enabled OrElse box.RbSetupOperator.Enabled)
            End Using
        End Using
    End Sub

End Class
