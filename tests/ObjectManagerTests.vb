''' <summary>
''' CDbObjectManager asks its sources in the order added and books on the first that knows the article.
''' </summary>
Public Class ObjectManagerTests

    ''' <summary>
    ''' This source knows exactly one article number and records every booking as text. The calls
    ''' the manager must not make throw NotSupportedException, so reaching one fails the test.
    ''' </summary>
    Private Class Source
        Inherits CDbObject

        Private ReadOnly article As String
        Friend ReadOnly Booked As New List(Of String)

        Public Sub New(article As String)
            Me.article = article
        End Sub

        Public Overrides Function Exist(artNr As String) As Boolean
            ' An exact match on the single article decides whether this source knows an article.
            Return artNr = article
        End Function

        Public Overrides Sub TransferFromToStockLog(_artId As String, _menge As Integer, _datum As Date, _mitarbeiter As Integer, _actionID As Integer, Optional _bemerkung As String = "Thekenverkauf")
            ' The remark is recorded so the test can see that the manager passes the default
            ' Thekenverkauf when its caller leaves it out.
            Booked.Add(String.Format("{0} {1} {2}", _artId, _menge, _bemerkung))
        End Sub

        Public Overrides Sub InwardGoodsMovement(_artId As String, _amount As Integer, _date As Date, _staffId As Integer, _actionID As Integer, _remark As String)
            Booked.Add(String.Format("{0} +{1}", _artId, _amount))
        End Sub

        Public Overrides Sub OutwardGoodsMovement(_artId As String, _amount As Integer, _date As Date, _staffId As Integer, _actionID As Integer, _remark As String)
            Booked.Add(String.Format("{0} -{1}", _artId, _amount))
        End Sub

        Public Overrides Function GetGroupname(artId As String) As String
            ' An unknown article yields an empty name. The manager has to go past such an answer
            ' to the next source.
            Return If(artId = article, "Gruppe " & article, "")
        End Function

        Public Overrides Function GetGroupnameById(id As Integer) As String
            ' Lookups by number reuse the article lookup on the number's text, so id 10 matches
            ' article "10".
            Return GetGroupname(id.ToString())
        End Function

        Public Overrides Function GetColumnByArticleNo(artId As String, columnName As String) As Object
            Return If(artId = article, columnName & " " & article, Nothing)
        End Function

        Public Overrides Function GetColumnById(id As Integer, columnName As String) As Object
            Return GetColumnByArticleNo(id.ToString(), columnName)
        End Function

        Public Overrides Function FindEANByBarcode(Name As String) As String
            Throw New NotSupportedException()
        End Function

        Public Overrides Function FindProductByBarcode(Barcode As String) As CDbSessionObject
            Throw New NotSupportedException()
        End Function

        Public Overrides Function IsZeroPriced(artNr As String) As Boolean
            Throw New NotSupportedException()
        End Function

        Public Overrides Function AskForPrice(artNr As String) As Boolean
            Throw New NotSupportedException()
        End Function

        Public Overrides Function IsStockWare(artNr As String) As Boolean
            Throw New NotSupportedException()
        End Function

        Public Overrides Function GetStockAmount(_artId As String) As Integer
            Throw New NotSupportedException()
        End Function

        Public Overrides Sub AddNewAuto(artNr As String, ean As String, name As String, amount As Integer, Optional group As Integer = 0)
            Throw New NotSupportedException()
        End Sub

        Public Overrides Function GetVATValue(artNr As String) As Decimal
            Throw New NotSupportedException()
        End Function
    End Class

    <Fact>
    Public Sub Manager_BooksOnTheFirstSourceThatKnowsTheArticle()
        ' The second and third sources both know "20". The third staying empty shows that only the
        ' first match books.
        Dim first As New Source("10"), second As New Source("20"), third As New Source("20")
        Dim manager As New CDbObjectManager()
        manager.Add(first)
        manager.Add(second)
        manager.Add(third)

        manager.TransferFromToStockLog("20", 2, Date.Today, 1)
        manager.InwardGoodsMovement("10", 5, Date.Today, 1, 0, "Lieferung")
        manager.OutwardGoodsMovement("20", 1, Date.Today, 1, 0, "Bruch")
        ' An article no source knows is dropped without error and booked nowhere.
        manager.OutwardGoodsMovement("30", 1, Date.Today, 1, 0, "Bruch")

        Assert.Equal({"10 +5"}, first.Booked)
        Assert.Equal({"20 2 Thekenverkauf", "20 -1"}, second.Booked)
        Assert.Empty(third.Booked)
    End Sub

    <Fact>
    Public Sub Manager_AsksTheNextSourceUntilOneAnswers()
        Dim manager As New CDbObjectManager()
        manager.Add(New Source("10"))
        manager.Add(New Source("20"))

        ' The first source answers an empty name for "20", yet the result comes from the second
        ' source.
        Assert.Equal("Gruppe 20", manager.GetGroupname("20"))
        Assert.Equal("Gruppe 10", manager.GetGroupnameById(10))
        ' When no source knows the article, the empty text comes back and a column lookup gives
        ' Nothing.
        Assert.Equal("", manager.GetGroupname("30"))
        Assert.Equal("preis 20", manager.GetColumnByArticleNo("20", "preis"))
        Assert.Equal("preis 10", manager.GetColumnById(10, "preis"))
        Assert.Null(manager.GetColumnById(30, "preis"))
    End Sub

End Class
