Imports SynchroServer

<Collection("program")>
Public Class DbInfoTests

    <Fact>
    Public Sub DbInfo_ReadsStationsPasswordEarliestDayAndDigits_AndFailsOnWrongPassword()
        Seed(7)
        ' Three election days in no order and a code width of 5; the earliest day, 2026/12/13, is
        ' the one expected.
        Sql("DELETE FROM 選挙情報; INSERT INTO 選挙情報 VALUES ('2026/12/20'), ('2026/12/13'), ('2027/01/10'); UPDATE SENCOM SET c_ad = '5'")
        WriteConfig()
        OnUi(Sub() Main())
        Assert.True(OnUi(Function() ＤＢ情報取得()))
        Assert.Equal(7, intPollsNum)
        Assert.Equal("zip-pw", ZipPassword)
        Assert.Equal(CStr(New Date(2026, 12, 13)), strVotingDay)
        Assert.Equal(5, touhyoukuCodeKeta)
        ' The counter array has one element more than the seven stations.
        Assert.Equal(8, polls監視回数A.Length)
        Password = "wrong"
        Assert.False(OnUi(Function() ＤＢ情報取得()))
        Assert.Contains("ＳＱＬサーバー接続に失敗しました。", Log())
    End Sub

End Class
