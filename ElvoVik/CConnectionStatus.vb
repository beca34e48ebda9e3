' Shows the adapter's connection status as a group of checkboxes, one per flag. The constructor
' builds the controls, which must happen before any other call. SetValues mirrors the
' ConnectionStatus part of a diagnosis record onto those controls. SetLanguage sets their captions
' from translator keys, independently of the values shown.
Imports ElvoVik.CCommunicator

Partial Public Class CConnectionStatus

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub


    ''' <summary>
    ''' Eight flags map one-to-one onto eight checkboxes, and each call replaces the whole display
    ''' with the current snapshot.
    ''' </summary>
    Public Sub SetValues(ByVal a_AdapterDiagnosis As CCommunicator.TAdapterDiagnosis)
        'show connection status
        With a_AdapterDiagnosis.ConnectionStatus
            Me.cbxAdapterConnected.Checked = .AdapterConnected
            Me.cbxFwDwnlDone.Checked = .FwDwnlDone
            Me.cbxFwDwnlFailed.Checked = .FwDwnlFailed
            Me.cbxAdapterLoggedIn.Checked = .AdapterLoggedIn
            Me.cbxUnableToGetAValidUsbHandle.Checked = .UnableToGetAValidUSBHandle
            Me.cbxUpdateTokenSettings.Checked = .UpdateTokenSetting
            Me.cbxForceColdstart.Checked = .ForceColdstart
            Me.cbxSetAdapterTimestamp.Checked = .SetAdapterTimestamp

        End With

    End Sub


    Public Sub SetLanguage(ByVal a_Translator As CTranslator)
        With a_Translator
            Me.cbxAdapterConnected.Text = .GetEntry("lbl_AdapterConnected")
            Me.cbxAdapterLoggedIn.Text = .GetEntry("lbl_AdapterLoggedIn")
            Me.cbxForceColdstart.Text = .GetEntry("lbl_ForceColdstart")
            Me.cbxFwDwnlDone.Text = .GetEntry("lbl_FwDwnlDone")
            Me.cbxFwDwnlFailed.Text = .GetEntry("lbl_FwDwnlFailed")
            Me.cbxSetAdapterTimestamp.Text = .GetEntry("lbl_SetAdapterTimestamp")
            ' This key lacks the "A" found in the control's name, so translation files must use
            ' this exact spelling.
            Me.cbxUnableToGetAValidUsbHandle.Text = .GetEntry("lbl_UnableToGetValidUsbHandle")
            Me.cbxUpdateTokenSettings.Text = .GetEntry("lbl_UpdateTokenSettings")

        End With

    End Sub

End Class
