Imports CorporateV10.BusinessLayer
Imports CorporateV10.Data
Imports CorporateV10.Data.Collections

''' <summary>
''' The data classes through DataAccess.SqlDataAccessLayer against the stand-in: a read, a write in
''' a transaction that returns the new id, and an update whose zero affected rows the caller reports.
''' </summary>
Public Class DataAccessTests
    Inherits ProgramTest

    <Fact>
    Public Sub ReadGivesTheOptionRowOnlyWhenExactlyOneMatches()
        Dim status = OptionsDefault.LoadDefaultOption_ByDescription("CorpOrgStatus")

        Assert.True(status.OptionsDefaultId > 0)
        Assert.Equal("open", status.ValueData)
        Assert.True(status.Sys)
        Assert.Null(OptionsDefault.LoadDefaultOption_ByDescription("NoSuchOption"))
    End Sub

    <Fact>
    Public Sub InsertReturnsTheNewIdAndTheRowReadsBack()
        ' A fixed time in whole seconds, so the value read back can be compared exactly.
        Dim savedAt = New Date(2024, 3, 31, 17, 45, 10)
        Dim first As New Configuration(EtlSharedClass.UserId, savedAt, "Quarter end", "[Options]" & vbCrLf & "cname=Test Centre" & vbCrLf)
        Dim second As New Configuration(EtlSharedClass.UserId, savedAt.AddDays(1), "Next day", "[Options]" & vbCrLf)
        first.Insert()
        second.Insert()

        Assert.True(first.ConfigID > 0)
        ' Each insert gets its own new id.
        Assert.NotEqual(first.ConfigID, second.ConfigID)
        Dim row = ConfigurationCollections.LoadConfigurationList().Single(Function(c) c.ConfigID = first.ConfigID)
        Assert.Equal(EtlSharedClass.UserId, row.UserID)
        Assert.Equal(savedAt, row.ConfigDate)
        Assert.Equal("Quarter end", row.Notes)
        Assert.Equal(first.Data, row.Data)
    End Sub

    <Fact>
    Public Sub UpdateOfARowChangedMeanwhileIsReportedAndNotCommitted()
        ' Two separate loads of the same row: theirs saves first, so mine's update is based on the
        ' row as it was before that save.
        Dim mine = ZalneVelUser.Load(2)
        Dim theirs = ZalneVelUser.Load(2)
        theirs.BeginEdit()
        theirs.Title = "Senior Bookkeeper"
        theirs.EndEdit()
        theirs.Save()

        mine.BeginEdit()
        mine.Title = "Payroll Clerk"
        mine.EndEdit()
        Assert.Throws(Of DBConcurrencyException)(Sub() mine.Save())

        Assert.Equal("Senior Bookkeeper", ZalneVelUser.Load(2).Title)
    End Sub
End Class
