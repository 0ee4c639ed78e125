Imports SMAP6.SmartInstaller

Public Class UpdaterTests
    <Fact>
    Public Sub UpdateAllIsRefusedWithoutLicence()
        Assert.False(New Updater(New List(Of String)).UpdateAll())
    End Sub
End Class
