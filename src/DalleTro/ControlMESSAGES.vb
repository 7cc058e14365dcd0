''' <summary>
''' Defines the data carried by two kinds of events: a text message tagged with a MessageTypes kind,
''' and a progress report made of a minimum, a maximum and a current value. Message arguments cannot
''' change after construction, while progress arguments can be changed afterwards through their
''' properties.
''' </summary>
Public Enum MessageTypes
    Beginn = 0
    Complete = 1
    Err = 2
    Other = 3
    Open = 4
    Close = 5
End Enum

Public Class MessageInvokedEventArgs : Inherits System.EventArgs
    Private sMessage As String
    ''' <summary>
    ''' The constructor always overwrites this default, so Other is never seen unless the
    ''' constructor changes.
    ''' </summary>
    Private eMessageType As MessageTypes = MessageTypes.Other

    Public Sub New(ByVal Message As String, ByVal MessageType As MessageTypes)
        Me.sMessage = Message
        Me.eMessageType = MessageType
    End Sub
    Public ReadOnly Property Message() As String
        Get
            Return Me.sMessage
        End Get
    End Property
    Public ReadOnly Property MessageType() As MessageTypes
        Get
            Return Me.eMessageType
        End Get
    End Property

End Class

Public Class ProgressChangedEventArgs : Inherits System.EventArgs
    Private dMinimum As Double = 0
    Private dMaximum As Double = 0
    Private dValue As Double = 0

    ''' <summary>
    ''' Values are stored as given with no ordering check, so (0, 10, 15) yields a Value of 15,
    ''' above its Maximum.
    ''' </summary>
    Public Sub New(ByVal Minimum As Double, ByVal Maximum As Double, ByVal Value As Double)
        Me.dMinimum = Minimum
        Me.dMaximum = Maximum
        Me.dValue = Value
    End Sub

    Public Property Minimum() As Double
        Get
            Return Me.dMinimum
        End Get
        Set(ByVal Value As Double)
            Me.dMinimum = Value
        End Set
    End Property
    Public Property Maximum() As Double
        Get
            Return Me.dMaximum
        End Get
        Set(ByVal Value As Double)
            Me.dMaximum = Value
        End Set
    End Property
    Public Property Value() As Double
        Get
            Return Me.dValue
        End Get
        Set(ByVal Value As Double)
            Me.dValue = Value
        End Set
    End Property
End Class
