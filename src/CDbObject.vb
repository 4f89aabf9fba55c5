#Region "Imports"

Imports System.Data.OleDb

#End Region ' Imports

''' <summary>
''' Contract for one product source registered with CDbObjectManager. The manager books stock
''' movements only on the first source whose Exist returns True.
''' </summary>
Public MustInherit Class CDbObject
    Inherits CDbObjectGeneric

    Public MustOverride Function FindEANByBarcode(Name As String) As String
    Public MustOverride Function FindProductByBarcode(Barcode As String) As CDbSessionObject
    ''' <summary>
    ''' Must be True only for articles this source can book, because a True here stops the manager's
    ''' search for any later source.
    ''' </summary>
    Public MustOverride Function Exist(artNr As String) As Boolean
    Public MustOverride Function IsZeroPriced(artNr As String) As Boolean
    Public MustOverride Function AskForPrice(artNr As String) As Boolean
    Public MustOverride Function IsStockWare(artNr As String) As Boolean
    'StockMovement
    Public MustOverride Sub InwardGoodsMovement(_artId As String, _amount As Integer, _date As Date, _staffId As Integer, _actionID As Integer, _remark As String)
    Public MustOverride Sub OutwardGoodsMovement(_artId As String, _amount As Integer, _date As Date, _staffId As Integer, _actionID As Integer, _remark As String)
    ''' <summary>
    ''' writes a stockMovement record (inout=0 thirdParty ist Quelle)
    ''' </summary>
    ''' <param name="_artId">Barcode des Produkts</param>
    ''' <param name="_menge">zu buchende Anzahl</param>
    ''' <param name="_datum">Datum d. Buchung</param>
    ''' <param name="_mitarbeiter">Stamm-ID des Mitarbeiters</param>
    ''' <remarks></remarks>
    Overloads Public MustOverride Sub TransferFromToStockLog(_artId As String, _menge As Integer, _datum As Date, _mitarbeiter As Integer, _actionID As Integer, Optional _bemerkung As String = "Thekenverkauf")
    '/StockMovement
    ''' <summary>
    ''' This is the amount you know. NOT the ware amount but the stock amount!
    ''' </summary>
    ''' <returns></returns>
    Public MustOverride Function GetStockAmount(ByVal _artId As String) As Integer 'actual stock amount of this item
    ''' <summary>
    ''' Return Nothing for an unknown article or column. The manager treats Nothing as "ask the next
    ''' source".
    ''' </summary>
    Public MustOverride Function GetColumnById(id As Integer, columnName As String) As Object
    Public MustOverride Function GetColumnByArticleNo(artId As String, columnName As String) As Object
    Public MustOverride Sub AddNewAuto(artNr As String, ean As String, name As String, amount As Integer, Optional group As Integer = 0)
    Public MustOverride Function GetVATValue(artNr As String) As Decimal
    ''' <summary>
    ''' Return "" for an unknown article. The manager treats "" as not found and moves on to the
    ''' next source.
    ''' </summary>
    Public MustOverride Function GetGroupname(artId As String) As String
    Public MustOverride Function GetGroupnameById(id As Integer) As String

End Class
