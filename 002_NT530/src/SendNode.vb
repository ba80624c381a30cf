''' <summary>
''' Tracks one outgoing frame through its retry cycle. The caller calls SendRefresh on the first
''' transmit and then polls NeedResend, calling ResendRefresh on each retry. Replies are stored
''' through RecvRefresh, which stops further resends. SendStatus and RecvStatus are plain Integers
''' compared against the enums. Program and DeviceInfo are property bags shaped like a service reply
''' that carries one device record.
''' </summary>
Public Class SendNode

    ''' <summary>
    ''' Values that NeedResend tests SendStatus against; once Timeout is set, NeedResend returns
    ''' False for good.
    ''' </summary>
    Public Enum SendStatusEnum
        None = 0
        Send = 1
        Timeout = 2
    End Enum
    ''' <summary>
    ''' The SendStatus values that SendNode and the calibration run set: never sent, sent, given up.
    ''' </summary>
    Public Enum SendStateEnumeration
        空 = 0
        完成 = 1
        发送失败 = 2
    End Enum
    ''' <summary>
    ''' Once RecvStatus is Recv while SendStatus is Send, NeedResend stops asking for resends.
    ''' </summary>
    Public Enum RecvStatusEnum
        None = 0
        Recv = 1
        Timeout = 2
    End Enum

    Public Property SendTime As DateTime
    Public Property SendData() As Byte()
    Public Property SendCount As Integer
    Public Property SendInterval As Integer
    Public Property SendTimeout As Integer
    Public Property SendStatus As Integer

    Public Property RecvStatus As Integer
    Public Property RecvDataList As List(Of Byte())

    Public Property ApiReply As Object


    ''' <summary>
    ''' Leaves SendTimeout at 0 and both statuses at 0 (None), so the first NeedResend returns True.
    ''' </summary>
    Public Sub New()

        RecvDataList = New List(Of Byte())()
    End Sub
    Public Sub New(ByVal Mysenddata As Byte())
        SendData = Mysenddata
        SendInterval = 0
        SendTimeout = 1000
        RecvStatus = RecvStatusEnum.None
        SendStatus = SendStatusEnum.None

        RecvDataList = New List(Of Byte())()
    End Sub

    ''' <summary>
    ''' Resets both statuses but keeps earlier entries in RecvDataList and leaves SendCount for
    ''' SendRefresh to clear.
    ''' </summary>
    Public Sub SetSendData(ByVal Mysenddata As Byte())
        SendData = Mysenddata
        SendInterval = 0
        SendTimeout = 1000
        RecvStatus = RecvStatusEnum.None
        SendStatus = SendStatusEnum.None
    End Sub

    Public Sub AddRecvData(ByVal RecvData As Byte())
        ' The list is public and settable, so it may have been replaced with Nothing.
        If RecvDataList Is Nothing Then
            RecvDataList = New List(Of Byte())()
        End If
        RecvDataList.Add(RecvData)
    End Sub

    ''' <summary>
    ''' Status 0 means never sent, so it returns True. Sent and unanswered returns True once
    ''' SendTimeout ms pass, while SendCount is 0 to 2. With 1000 ms that gives up to 4 sends about
    ''' 1 s apart. At SendCount 3 both statuses become 2, and from then on it returns False.
    ''' </summary>
    Public Function NeedResend() As Boolean
        If SendStatus = SendStatusEnum.Send AndAlso RecvStatus = RecvStatusEnum.Recv Then Return False
        If SendStatus = SendStatusEnum.Timeout Then Return False

        If SendStatus = SendStatusEnum.Send Then
            If SendCount < 3 Then
                ' Example: with SendTime 10:00:00.000 and SendTimeout 1000, this returns True only
                ' after 10:00:01.000.
                If SendTime.AddMilliseconds(SendTimeout) < Now Then Return True
                Return False
            Else
                RecvStatus = RecvStatusEnum.Timeout
                SendStatus = SendStatusEnum.Timeout
                Return False
            End If
        Else
            Return True

        End If
    End Function

    ''' <summary>
    ''' When SendCount reaches 3 here, the next NeedResend marks both statuses Timeout instead of
    ''' resending.
    ''' </summary>
    Public Sub ResendRefresh()
        SendStatus = SendStatusEnum.Send
        SendCount = SendCount + 1
        SendTime = Now
    End Sub

    ''' <summary>
    ''' Must follow the first transmit; until then SendStatus stays None and NeedResend keeps
    ''' returning True.
    ''' </summary>
    Public Sub SendRefresh()
        SendStatus = SendStatusEnum.Send
        SendTime = Now
        SendCount = 0
    End Sub

    ''' <summary>
    ''' Sets Recv without checking SendStatus, so a reply that comes in while SendStatus is still
    ''' None does not stop NeedResend from returning True.
    ''' </summary>
    Public Sub RecvRefresh(ByVal RecvData As Byte())
        AddRecvData(RecvData)
        RecvStatus = RecvStatusEnum.Recv
    End Sub

End Class

Public Class Program

    Public Property IsOk As Boolean
    Public Property Message As Object
    Public Property Status As Integer
    Public Property Response As DeviceInfo
End Class

Public Class DeviceInfo
    Public Property ClientId As Integer
    Public Property MachineType As Integer
    Public Property Uuid As String
    Public Property OrderNo As String
    Public Property ProductId As Integer
    Public Property DeviceName As String
    Public Property SecretKey As String
    Public Property CreateTimeStr As String
    Public Property CreateTimeUnix As Long
    Public Property UpdateTimeStr As String
    Public Property UpdateTimeUnix As Long
    Public Property HotelCode As Object
    Public Property Remark As String
    Public Property ExcelFileName As Object
    Public Property ExcelBatchFlag As Long
    Public Property ClientStatus As Object
    Public Property IsDelete As Boolean
    Public Property BrandId As Object
    Public Property McuUuid As String
End Class
