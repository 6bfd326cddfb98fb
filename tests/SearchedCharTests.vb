''' <summary>
''' Checks that the SearchedChar of each of the three managers counts the characters it does not
''' accept: 0 in a mixed kana, kanji, full-width and ASCII sample, and 5 for 髙, ①, α, 﨑 and ヴ.
''' </summary>
Public Class SearchedCharTests

    <Fact>
    Public Sub CountsOnlyDoubleByteCharactersOutsideTheAcceptedRanges()
        For Each searched As Func(Of String, Short) In {Function(text) CardRWManager.SearchedChar(text), Function(text) CardRWManagerNoPoint.SearchedChar(text), Function(text) CardRWFreeReservationManager.SearchedChar(text)}
            Assert.Equal(0S, searched("山田　花子 やまだ ハナコ ＡＢＣ１２３！ヶ 熙 ABC"))
            Assert.Equal(5S, searched("髙山田①花子α﨑ヴ"))
        Next
    End Sub
End Class
