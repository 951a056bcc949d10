Imports DorleTra
Imports Xunit

Public Class DorleTraTests
  Private Shared ReadOnly Common As MELRADEXCommon = TestCommon.Instance

  <Fact>
  Public Sub ByteCountsFormat()
    Assert.Equal("1.5MB", Common.MELRADEX_ByteCountToString(1572864))
  End Sub
End Class
