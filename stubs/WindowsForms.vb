' Stand-in for the outside NorthernApex library's WinForms helpers: control validators whose failures
' are shown with an ErrorProvider, and the start of a form's worker threads once the form is shown.
Namespace NorthernApex.Windows.Forms

    ''' <summary>
    ''' Thrown by a validator that refuses a value; its message is meant for the user.
    ''' </summary>
    Public Class ValidationException
        Inherits Exception

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

    End Class

    Public Class FormControlValidator

        ''' <summary>
        ''' True when value is all digits; otherwise throws a ValidationException with message.
        ''' </summary>
        Public Shared Function IsNumericCheck(ByVal value As String, ByVal message As String) As Boolean
            If String.IsNullOrEmpty(value) OrElse Not value.All(Function(c) c >= "0"c AndAlso c <= "9"c) Then
                Throw New ValidationException(message)
            End If
            Return True
        End Function

    End Class

    ''' <summary>
    ''' Runs custom validators for controls and shows their failures next to the controls.
    ''' </summary>
    Public Class FormValidator

        Public Delegate Function CustomValidatorDelegate(ByVal Ctrl As Control) As Boolean
        Public Delegate Sub ControlValidatedDelegate(ByVal sender As FormValidator, ByVal ctrl As Control, ByVal valid As Boolean, ByVal ex As Exception)

        Public Event ControlValidated As ControlValidatedDelegate

        Private ReadOnly mErrors As New ErrorProvider()
        Private ReadOnly mEntries As New List(Of (Ctrl As Control, ErrorMessage As String, Validator As CustomValidatorDelegate))

        ''' <summary>
        ''' Registers the validator; with validateOnLeave it also runs when the control validates.
        ''' </summary>
        Public Sub AddCustomValidator(ByVal ctrl As Control, ByVal errorMessage As String, ByVal validator As CustomValidatorDelegate, ByVal validateOnLeave As Boolean)
            Dim entry = (ctrl, errorMessage, validator)
            mEntries.Add(entry)
            ' The event is not cancelled, so focus may leave an invalid control.
            If validateOnLeave Then AddHandler ctrl.Validating, Sub(s, e) Validate(entry)
        End Sub

        ''' <summary>
        ''' Runs every validator; True when all pass. ex is the first failure, Nothing when valid.
        ''' </summary>
        Public Function IsValid(ByRef ex As Exception) As Boolean
            ex = Nothing
            For Each entry In mEntries
                Dim failure As Exception = Validate(entry)
                If ex Is Nothing Then ex = failure
            Next
            Return ex Is Nothing
        End Function

        ''' <summary>
        ''' Runs one validator, shows or clears its error and raises ControlValidated; returns the failure.
        ''' </summary>
        Private Function Validate(ByVal entry As (Ctrl As Control, ErrorMessage As String, Validator As CustomValidatorDelegate)) As Exception
            Dim failure As Exception = Nothing
            Try
                If Not entry.Validator(entry.Ctrl) Then
                    failure = New ValidationException(If(String.IsNullOrEmpty(entry.ErrorMessage), "Invalid value", entry.ErrorMessage))
                End If
            Catch ex As Exception
                failure = ex
            End Try
            mErrors.SetError(entry.Ctrl, If(failure Is Nothing, "", failure.Message))
            RaiseEvent ControlValidated(Me, entry.Ctrl, failure Is Nothing, failure)
            Return failure
        End Function

    End Class

    ''' <summary>
    ''' Holds the worker threads made while a form loads, and starts them once the form is shown.
    ''' </summary>
    Public NotInheritable Class IdleManager

        Private Shared ReadOnly mManagers As New List(Of NorthernApex.Threading.ThreadManager)

        Public Shared Sub AddControl(ByVal manager As NorthernApex.Threading.ThreadManager)
            mManagers.Add(manager)
        End Sub

        ''' <summary>
        ''' Starts every registered manager; they belong to the form from then on.
        ''' </summary>
        Public Shared Sub Start(ByVal form As Form)
            For Each manager In mManagers
                manager.Start()
            Next
            mManagers.Clear()
        End Sub

    End Class

End Namespace
