' Combines several CDbObject sources behind one object. Sources are registered with Add, and every
' lookup or stock movement asks them in registration order. It stops at the first source that
' answers or that reports the article exists. The read-only properties describe a single cached
' CDbGenericObjectData record held in Obj. Create hands out one shared instance kept in the shared
' field this.
#Region "Imports"

Imports System.Data.OleDb

#End Region ' Imports

''' <summary>
''' Plain record of one article's data; the manager's accessors read these fields, and IsZeroPriced
''' and StockAmount derive their results from price and stockware.
''' </summary>
Public Class CDbGenericObjectData
    Public artNo As String
    Public barcode As String
    Public name As String
    Public amount As Integer
    Public stockware As Boolean
    Public price As Decimal
    Public askForPrice As Boolean
    Public vatValue As Decimal
End Class

Public Class CDbObjectManager

#Region "Members"

    ''' <summary>
    ''' Queried in insertion order, so a source added earlier takes precedence whenever two sources
    ''' know the same article.
    ''' </summary>
    Private Sources As New List(Of CDbObject)
    ''' <summary>
    ''' Current article record behind the read-only properties; while it is Nothing, Exist is False,
    ''' the string properties return "" and the other properties end without a Return, yielding
    ''' their type's default (False or 0).
    ''' </summary>
    Dim Obj As CDbGenericObjectData = Nothing

#End Region ' Members

#Region "Accessors"

    ''' <summary>
    ''' Creates the shared instance on the first call and returns that same instance afterwards; the
    ''' public constructor still allows separate instances that Create does not hand out.
    ''' </summary>
    Public Shared Function Create() As CDbObjectManager
        If this Is Nothing Then
            this = New CDbObjectManager()
        End If
        Return this
    End Function

    ''' <summary>
    ''' Alternate reference
    ''' </summary>
    Public Shared this As CDbObjectManager

    Public Sub New()
    End Sub

#End Region ' Accessors

#Region "Interface"

    Public Sub Add(member As CDbObject)
        Sources.Add(member)
    End Sub

    Public ReadOnly Property ArtNo As String
        Get
            If Obj IsNot Nothing Then
                Return Obj.artNo
            End If
            Return ""
        End Get
    End Property

    Public ReadOnly Property Barcode As String
        Get
            If Obj IsNot Nothing Then
                Return Obj.barcode
            End If
            Return ""
        End Get
    End Property

    Public ReadOnly Property Name As String
        Get
            If Obj IsNot Nothing Then
                Return Obj.name
            End If
            Return ""
        End Get
    End Property

    Public ReadOnly Property IsZeroPriced As Boolean
        Get
            If Obj IsNot Nothing Then
                Return Obj.price = 0
            End If
        End Get
    End Property

    Public ReadOnly Property Price As Decimal
        Get
            If Obj IsNot Nothing Then
                Return Obj.price
            End If
        End Get
    End Property

    Public ReadOnly Property AskForPrice As Boolean
        Get
            If Obj IsNot Nothing Then
                Return Obj.askForPrice
            End If
        End Get
    End Property

    Public ReadOnly Property IsStockware As Boolean
        Get
            If Obj IsNot Nothing Then
                Return Obj.stockware
            End If
        End Get
    End Property

    Public ReadOnly Property Exist As Boolean
        Get
            Return Obj IsNot Nothing
        End Get
    End Property


    ''' <summary>
    ''' returns -1 if it is no stockware and can not answer this record (default)
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property StockAmount As Integer
        Get
            ' For a non-stock article the result is -1 whatever amount holds; with Obj Nothing the
            ' getter ends without a Return and yields 0.
            If Obj IsNot Nothing Then
                Return IIf(Obj.stockware, Obj.amount, -1)
            End If
        End Get
    End Property

    Public ReadOnly Property VATValue As Decimal
        Get
            If Obj IsNot Nothing Then
                Return Obj.vatValue
            End If
        End Get
    End Property

    ''' <summary>
    ''' Forwards to the first source whose Exist accepts the article, always passing action ID 0; if
    ''' no source knows the article nothing is written and no error is raised.
    ''' </summary>
    Public Sub TransferFromToStockLog(_artId As String, _menge As Integer, _datum As Date, _mitarbeiter As Integer, Optional _bemerkung As String = "Thekenverkauf")
        For i = 0 To Sources.Count - 1
            If Sources(i).Exist(_artId) Then
                Sources(i).TransferFromToStockLog(_artId, _menge, _datum, _mitarbeiter, 0, _bemerkung)
                Exit For
            End If
        Next
    End Sub

    Public Sub InwardGoodsMovement(_artId As String, _amount As Integer, _date As Date, _staffId As Integer, _actionID As Integer, _remark As String)
        For i = 0 To Sources.Count - 1
            If Sources(i).Exist(_artId) Then
                Sources(i).InwardGoodsMovement(_artId, _amount, _date, _staffId, _actionID, _remark)
                Exit For
            End If
        Next
    End Sub

    Public Sub OutwardGoodsMovement(_artId As String, _amount As Integer, _date As Date, _staffId As Integer, _actionID As Integer, _remark As String)
        For i = 0 To Sources.Count - 1
            If Sources(i).Exist(_artId) Then
                Sources(i).OutwardGoodsMovement(_artId, _amount, _date, _staffId, _actionID, _remark)
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Takes the first non-empty group name in source order, e.g. sources returning "" and then
    ''' "Drinks" give "Drinks"; with no sources or no match the result is "".
    ''' </summary>
    Public Function GetGroupname(artId As String) As String
        Dim res As String = ""
        For i = 0 To Sources.Count - 1
            res = Sources(i).GetGroupname(artId)
            If res <> "" Then Exit For
        Next
        Return res
    End Function

    Public Function GetGroupnameById(artId As Integer) As String
        Dim res As String = ""
        For i = 0 To Sources.Count - 1
            res = Sources(i).GetGroupnameById(artId)
            If res <> "" Then Exit For
        Next
        Return res
    End Function


    ''' <summary>
    ''' Same first-answer rule as GetGroupname, but a source counts as answering when it returns
    ''' anything other than Nothing, so an empty string or DBNull.Value from an earlier source ends
    ''' the search.
    ''' </summary>
    Public Function GetColumnByArticleNo(artId As String, colName As String) As Object
        Dim res As Object = Nothing
        For i = 0 To Sources.Count - 1
            res = Sources(i).GetColumnByArticleNo(artId, colName)
            If res IsNot Nothing Then Exit For
        Next
        Return res
    End Function

    Public Function GetColumnById(id As Integer, colName As String) As Object
        Dim res As Object = Nothing
        For i = 0 To Sources.Count - 1
            res = Sources(i).GetColumnById(id, colName)
            If res IsNot Nothing Then Exit For
        Next
        Return res
    End Function
#End Region ' Interface

End Class
