' Shows a snapshot of the communicator's status as a group of checkboxes. The constructor must
' finish building the controls before either method is called. SetValues copies the flags from a
' diagnosis record into the checkboxes. SetLanguage sets the checkbox captions from a translator.
' The two methods share no state and can be called in either order.
Imports ElvoVik.CCommunicator

Partial Public Class CCommStatus

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    ''' <summary>
    ''' Each checkbox takes the matching flag from CommunicationStatus, so every call overwrites the
    ''' state shown by the previous call.
    ''' </summary>
    Public Sub SetValues(ByVal a_AdapterDiagnosis As CCommunicator.TAdapterDiagnosis)
        'show communicator status
        With a_AdapterDiagnosis.CommunicationStatus
            Me.cbxExecuteBroadcast.Checked = .ExecuteBroadcast
            Me.cbxStartStandardRequest.Checked = .StartStandardRequest
            Me.cbxExecuteStandardRequest.Checked = .ExecuteStandardRequest
            Me.cbxWaitResponse.Checked = .WaitResponse
            Me.cbxWaitDelayedResponse.Checked = .WaitDelayedResponse
            Me.cbxAcyclicOperationPending.Checked = .AcyclicOperationPending
        End With

    End Sub

    ''' <summary>
    ''' Each caption is looked up by a fixed key, so a key missing from the translator affects only
    ''' that checkbox's text.
    ''' </summary>
    Public Sub SetLanguage(ByVal a_Translator As CTranslator)

        With a_Translator
            Me.cbxAcyclicOperationPending.Text = .GetEntry("lbl_AcyclicOperationPending")
            Me.cbxExecuteBroadcast.Text = .GetEntry("lbl_ExecuteBroadcast")
            Me.cbxExecuteStandardRequest.Text = .GetEntry("lbl_ExecuteStandardRequest")
            Me.cbxStartStandardRequest.Text = .GetEntry("lbl_StartStandardRequest")
            Me.cbxWaitDelayedResponse.Text = .GetEntry("lbl_WaitDelayedResponse")
            Me.cbxWaitResponse.Text = .GetEntry("lbl_WaitResponse")

        End With

    End Sub

End Class
