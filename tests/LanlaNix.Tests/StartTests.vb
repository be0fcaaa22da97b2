''' <summary>Job 1 and 2: the start menu, the local database it creates and upgrades, its keys.</summary>
Public Class StartTests

    <Fact>
    Public Sub FirstStartCreatesTheDatabaseAndALaterStartUpgradesIt()
        Fresh()
        Dim menu As StartUpForm = Start()
        Assert.True(File.Exists(DatabaseFile))
        Assert.Contains("V. " & GetType(StartUpForm).Assembly.GetName().Version.Revision, Said(menu))
        For Each table As String In {"Articles", "SizeColors", "Sizes", "Colors", "EanNos", "Employees", "Setup", "Orders", "OrderLines"}
            Assert.Equal(0L, Sql("Select count(*) from " & table))
        Next
        menu.Close()

        ' An older file, without Articles.St, gets the column on the next start.
        Sql("ALTER TABLE Articles DROP COLUMN St")
        Start().Close()
        Assert.Equal(1L, Sql("SELECT COUNT(*) FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME='Articles' AND COLUMN_NAME='St'"))
        Done()
    End Sub
End Class
