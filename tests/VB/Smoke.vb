Public Class Smoke
    <Fact> Public Sub Runs()
        Assert.True(GetType(PWID.IPACTwareWindow).GetInterfaces().Contains(GetType(PWID.IPACTwareDescriptor)))
    End Sub
End Class
