' Carries the outcome of one handshake exchange: the text sent, the raw text received, the parsed
' answer, any error and the elapsed time, together with a status code. It has no logic of its own;
' callers fill the properties after an exchange and read them back.
Option Explicit On
Option Strict On

Imports GBasic


Public Class GResponseView
    Public Enum StatusEnum
        Success = 0
        ErrorsInResponse = 1
        TransmissionError = 2
        Pending = 3
    End Enum

    Public Property ElapsedMilliSeconds As Long

    Private mvarStatus As StatusEnum
    Public Property Status() As StatusEnum
        Get
            Status = mvarStatus
        End Get
        Set(ByVal value As StatusEnum)
            mvarStatus = value
        End Set
    End Property

    Private mvarStrSend As String
    Public Property StrSend() As String
        Get
            StrSend = mvarStrSend
        End Get
        Set(ByVal Value As String)
            mvarStrSend = Value
        End Set
    End Property

    Private mvarStrResponse As String
    Public Property StrResponse() As String
        Get
            StrResponse = mvarStrResponse
        End Get
        Set(ByVal Value As String)
            mvarStrResponse = Value
        End Set
    End Property

    Private mvarError As GBasic.GError
    Public Property GBError() As GBasic.GError
        Get
            GBError = mvarError
        End Get
        Set(ByVal Value As GBasic.GError)
            mvarError = Value
        End Set
    End Property

    Private mvarHSHAnswer As GHSHData
    Public Property HSHAnswer() As GHSHData
        Get
            HSHAnswer = mvarHSHAnswer
        End Get
        Set(ByVal Value As GHSHData)
            mvarHSHAnswer = Value
        End Set
    End Property

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Lets a caller create the view already marked, for example as Pending, before the exchange
    ''' runs; the parameterless form leaves Status at Success, the enum's zero value.
    ''' </summary>
    Public Sub New(ByVal status As StatusEnum)
        mvarStatus = status
    End Sub

End Class
