''' <summary>
''' A plain record of one process. The constructor sets its id, image name and owning user, while
''' the path, description, company and start and end times are filled in afterwards.
''' </summary>
Public Class Process
#Region "Public Process Variable"
    Public mPID As Integer
    Public mImageName As String
    Public mUsername As String
    Public FullPath As String
    Public Description As String
    Public Company As String
    Public EndTime As DateTime
#End Region

#Region "Public Process Property"
    Private mStartTime As DateTime
    Public Property StartTime() As DateTime
        Get
            Return mStartTime
        End Get
        Set(ByVal Value As DateTime)
            mStartTime = Value
        End Set
    End Property
#End Region

#Region "Public Process Initialize"
    Sub New(ByVal PID As Integer, ByVal ImageName As String, ByVal Username As String)
        mPID = PID
        mImageName = ImageName
        mUsername = Username
    End Sub
#End Region

End Class
