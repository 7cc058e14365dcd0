''' <summary>The identity of the device.</summary>
Friend Class DeviceID
    Friend Class MyDevice
        ''' <summary>The device's name identifies it.</summary>
        Friend Shared ReadOnly Property ID() As String
            Get
                Return Environment.MachineName
            End Get
        End Property
    End Class
End Class
