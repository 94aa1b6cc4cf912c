Public Class KeyboardNormalKeyPressTests

    <Fact>
    Sub KeyPressSendsOnePress()
        OnDispatcher(Sub()
                         AppUtil.KeyN.KeyPress(VK_TAB)
                         Assert.Equal({"down 9", "up 9"}, Events())
                     End Sub)
    End Sub

    <Fact>
    Sub KeyDownRepeatsAfterHalfASecondUntilItsEnd()
        OnDispatcher(Sub()
                         Dim watch = Stopwatch.StartNew()
                         AppUtil.KeyN.KeyDown(VK_RIGHT, 1000)
                         Assert.Equal({"down 39", "up 39"}, Events())
                         Pump(300)
                         If watch.ElapsedMilliseconds < 500 Then Assert.Equal(1, Presses(VK_RIGHT))
                         Pump(1000)
                         Dim held = Presses(VK_RIGHT)
                         ' 0 ms, 500 ms, then every 50 ms up to 1000 ms: at most 12.
                         Assert.InRange(held, 3, 12)
                         Pump(300)
                         Assert.Equal(held, Presses(VK_RIGHT))
                     End Sub)
    End Sub

    <Fact>
    Sub KeyUpEndsTheRepeat()
        OnDispatcher(Sub()
                         AppUtil.KeyN.KeyDown(VK_DOWN)
                         Pump(725)
                         AppUtil.KeyN.KeyUp()
                         ' Under Mono a tick queued just before KeyUp still runs: let it pass.
                         Pump(30)
                         Dim held = Presses(VK_DOWN)
                         Assert.True(held >= 2)
                         Pump(300)
                         Assert.Equal(held, Presses(VK_DOWN))
                         Assert.Equal(held, Events().Count(Function(line) line = "up 40"))
                     End Sub)
    End Sub

    <Fact>
    Sub GetVirtualKeyKnowsItsNamesInAnyCase()
        Assert.Equal(VK_NEXT, KeyboardNormalKeyPress.GetVirtualKey("PgDn"))
        Assert.Equal(VK_ESCAPE, KeyboardNormalKeyPress.GetVirtualKey("ESC"))
        Assert.Equal(VK_RETURN, KeyboardNormalKeyPress.GetVirtualKey("決定"))
        Assert.Equal(VK_RIGHT, KeyboardNormalKeyPress.GetVirtualKey("＞"))
        Assert.Equal(VK_SPACE, KeyboardNormalKeyPress.GetVirtualKey("　"))
        Assert.Equal(CType(0, SendKey.VirtualKeys), KeyboardNormalKeyPress.GetVirtualKey("Shift"))
    End Sub

End Class

Public Class KeyboardModifiredKeyPressTests

    <Fact>
    Sub ModifierIsHeldUntilKeyUp()
        OnDispatcher(Sub()
                         AppUtil.InitKeyM()
                         AppUtil.KeyM(VK_SHIFT).KeyDown(VK_SHIFT)
                         Assert.True(AppUtil.KeyM(VK_SHIFT).IsKeyDown)
                         Assert.Equal({"down 16"}, Events())
                         AppUtil.KeyM(VK_SHIFT).KeyUp()
                         Assert.False(AppUtil.KeyM(VK_SHIFT).IsKeyDown)
                         Assert.Equal({"down 16", "up 16"}, Events())
                     End Sub)
    End Sub

    <Fact>
    Sub EachModifierIsHeldAndReleasedOnItsOwn()
        OnDispatcher(Sub()
                         AppUtil.InitKeyM()
                         AppUtil.InitKeyM()
                         Assert.Equal(New SendKey.VirtualKeys() {VK_SHIFT, VK_CONTROL, VK_MENU, VK_LWIN}, AppUtil.KeyM.Keys.ToArray())
                         AppUtil.KeyM(VK_CONTROL).KeyDown(VK_CONTROL)
                         AppUtil.KeyM(VK_LWIN).KeyDown(VK_LWIN)
                         AppUtil.KeyM(VK_CONTROL).KeyUp()
                         Assert.True(AppUtil.KeyM(VK_LWIN).IsKeyDown)
                         Assert.Equal({"down 17", "down 91", "up 17"}, Events())
                         AppUtil.KeyM(VK_LWIN).KeyUp()
                         Assert.Equal("up 91", Events().Last())
                     End Sub)
    End Sub

    <Fact>
    Sub ModifierIsReleasedAfterItsTime()
        OnDispatcher(Sub()
                         AppUtil.InitKeyM()
                         AppUtil.KeyM(VK_MENU).KeyDown(VK_MENU, 200)
                         Pump(500)
                         Assert.False(AppUtil.KeyM(VK_MENU).IsKeyDown)
                         Assert.Equal({"down 18", "up 18"}, Events().Distinct())
                     End Sub)
    End Sub

    <Fact>
    Sub GetVirtualKeyKnowsModifierNamesInAnyCase()
        Assert.Equal(VK_SHIFT, KeyboardModifiredKeyPress.GetVirtualKey("SHIFT"))
        Assert.Equal(VK_CONTROL, KeyboardModifiredKeyPress.GetVirtualKey("コントロール"))
        Assert.Equal(VK_LWIN, KeyboardModifiredKeyPress.GetVirtualKey("Windows"))
        Assert.Equal(CType(0, SendKey.VirtualKeys), KeyboardModifiredKeyPress.GetVirtualKey("Tab"))
    End Sub

End Class
