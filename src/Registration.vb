' Holds one line of an article registration: article and size/color ids, their display texts and a
' decimal count. Setters for the texts and the count raise PropertyChanged only when the value
' really changes, so a bound view refreshes just on edits, while the two id setters store
' silently.
Option Strict On
Option Explicit On

Imports Microsoft.VisualBasic
Imports System
Imports System.ComponentModel


Public Class Registration
    Implements INotifyPropertyChanged
    Private mArticleId As Integer
    Private mSizeColorId As Integer
    Private mArticleNo As String
    Private mArticleName As String
    Private mSizeColorname As String
    Private mCount As Decimal

    ''' <summary>
    ''' Fields are written directly, so building an object raises no PropertyChanged; the Name
    ''' argument becomes ArticleName.
    ''' </summary>
    Public Sub New(ByVal ArticleId As Integer, ByVal SizeColorId As Integer, ByVal ArticleNo As String, ByVal Name As String, ByVal SizeColorName As String, ByVal Count As Decimal)
        mArticleId = ArticleId
        mSizeColorId = SizeColorId
        mArticleNo = ArticleNo
        mArticleName = Name
        mCount = Count
        mSizeColorname = SizeColorName
    End Sub

    ''' <summary>
    ''' Neither id setter raises PropertyChanged, so listeners do not see id changes.
    ''' </summary>
    Public Property SizeColorId() As Integer

        Get
            Return mSizeColorId
        End Get
        Set(ByVal Value As Integer)
            mSizeColorId = Value
        End Set

    End Property

    Public Property ArticleId() As Integer

        Get
            Return mArticleId
        End Get
        Set(ByVal Value As Integer)
            mArticleId = Value
        End Set

    End Property


    Public Property ArticleNo() As String

        Get
            Return mArticleNo
        End Get
        Set(ByVal Value As String)
            ' VB string <> treats Nothing and "" as equal, so setting Nothing over "" raises no
            ' event and keeps "".
            If mArticleNo <> Value Then
                mArticleNo = Value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ArticleNo"))
            End If
        End Set

    End Property

    Public Property ArticleName() As String
        Get
            Return mArticleName
        End Get
        Set(ByVal Value As String)
            If mArticleName <> Value Then
                mArticleName = Value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ArticleName"))
            End If
        End Set
    End Property

    Public Property SizeColorName() As String
        Get
            Return mSizeColorname
        End Get
        Set(ByVal Value As String)
            If mSizeColorname <> Value Then
                mSizeColorname = Value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SizeColorName"))
            End If
        End Set
    End Property

    Public Property Count() As Decimal
        Get
            Return mCount
        End Get
        Set(ByVal Value As Decimal)
            ' Decimal comparison ignores scale: setting 1.00 over 1.0 counts as no change, raises
            ' nothing and keeps 1.0.
            If mCount <> Value Then
                mCount = Value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Count"))
            End If
        End Set
    End Property

    ''' <summary>
    ''' RaiseEvent does nothing while no handler is attached, so unbound instances work.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class
