''' <summary>
''' Carries an operation's outcome as a success flag and error message, with the generic form also
''' holding result data; the Success and Failure factories build each case, and assigning a
''' non-empty message through ErrorMessage also clears IsSuccess.
''' </summary>
Public Class OperationResult
    Private _errorMessage As String = String.Empty
    Public Property IsSuccess As Boolean = True
    Public Property ErrorMessage As String
        Get
            Return _errorMessage
        End Get
        Set(value As String)
            _errorMessage = value
            ' Setting the message back to empty does not restore IsSuccess to True.
            If Not String.IsNullOrEmpty(value) Then
                IsSuccess = False
            End If
        End Set
    End Property

    Public Sub New()
        ' Goes through the setter with an empty message, so IsSuccess keeps its True default.
        ErrorMessage = String.Empty
    End Sub

    Shared Function Success() As OperationResult
        Dim op As New OperationResult
        op.IsSuccess = True
        Return op
    End Function
    Shared Function Failure(errorMessage As String) As OperationResult
        Dim op As New OperationResult
        ' Set explicitly because an empty or null message would not clear the flag through the
        ' setter.
        op.IsSuccess = False
        op.ErrorMessage = errorMessage
        Return op
    End Function

End Class


Public Class OperationResult(Of T)
    Private _errorMessage As String = String.Empty
    Public Property IsSuccess As Boolean = True
    Public Property ErrorMessage As String
        Get
            Return _errorMessage
        End Get
        Set(value As String)
            _errorMessage = value
            If Not String.IsNullOrEmpty(value) Then
                IsSuccess = False
            End If
        End Set
    End Property
    Public Property Data As T

    Public Sub New()
        ErrorMessage = String.Empty
    End Sub

    Shared Function Success(data As T) As OperationResult(Of T)
        Dim op As New OperationResult(Of T)
        op.Data = data
        op.IsSuccess = True
        Return op
    End Function
    Shared Function Failure(errorMessage As String) As OperationResult(Of T)
        Dim op As New OperationResult(Of T)
        op.ErrorMessage = errorMessage
        op.IsSuccess = False
        Return op
    End Function
End Class
