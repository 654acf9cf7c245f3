' Shows a modal progress dialog on its own background thread, so the calling thread can keep
' working and push updates. Show starts that thread, which builds FrmProgress, centers it on the
' owner and calls ShowDialog. Show blocks until the dialog's first activation sets startEvent.
' Property setters store the value and, once the form exists, Invoke a small setter on the
' dialog's thread. Close sets closing so that form_Closing lets the close through, which ends
' ShowDialog and lets the thread dispose the form; a user's attempt to close is cancelled.
Imports System.Threading

Public Class ProgressBarControl
    Implements IDisposable

    Private m_statusForm As FrmProgress

    ''' <summary>
    ''' The value must lie between Minimum and Maximum, 0 to 100 by default, or the ProgressBar
    ''' rejects it when Invoke applies it.
    ''' </summary>
    Public Property ValuePercent() As Integer
        Get
            Return m_ValuePercent
        End Get
        Set(ByVal value As Integer)
            m_ValuePercent = value
            If Not Me.m_statusForm Is Nothing Then
                ' Invoke waits until the dialog's thread has applied the value.
                Me.m_statusForm.Invoke(New System.Windows.Forms.MethodInvoker(AddressOf SetProgressValuePercent))
            End If
        End Set
    End Property

    Private m_ValuePercent As Integer

    Public Property SetMsg() As String
        Get
            Return _setMsg
        End Get
        Set(ByVal value As String)
            _setMsg = value
            If Not Me.m_statusForm Is Nothing Then
                Me.m_statusForm.Invoke(New System.Windows.Forms.MethodInvoker(AddressOf SetMsgValue))
            End If
        End Set
    End Property

    Private _setMsg As String

    Private startEvent As ManualResetEvent
    ''' <summary>
    ''' showed makes Show a one-time call per instance. closing lets form_Closing tell a Close call
    ''' apart from a user's close.
    ''' </summary>
    Private showed As Boolean = False
    Private closing As Boolean = False
    Private ownerForm As System.Windows.Forms.Form
    Private thread As System.Threading.Thread

    Private _title As String = "進行状況"
    Public Property Title() As String
        Get
            Return _title
        End Get
        Set(ByVal Value As String)
            _title = Value
            If Not Me.m_statusForm Is Nothing Then
                Me.m_statusForm.Invoke(New System.Windows.Forms.MethodInvoker(AddressOf SetTitle))
            End If
        End Set
    End Property

    Private _minimum As Integer = 0
    Public Property Minimum() As Integer
        Get
            Return _minimum
        End Get
        Set(ByVal Value As Integer)
            _minimum = Value
            If Not Me.m_statusForm Is Nothing Then
                Me.m_statusForm.Invoke(New System.Windows.Forms.MethodInvoker(AddressOf SetProgressMinimum))
            End If
        End Set
    End Property

    Private _maximum As Integer = 100
    Public Property Maximum() As Integer
        Get
            Return _maximum
        End Get
        Set(ByVal Value As Integer)
            _maximum = Value
            If Not Me.m_statusForm Is Nothing Then
                Me.m_statusForm.Invoke(New System.Windows.Forms.MethodInvoker(AddressOf SetProgressMaximum))
            End If
        End Set
    End Property

    Private _value As Integer = 0
    Private _message As String = ""

    Public Sub New()
    End Sub

    Public Sub Close()
        Try
            If Not Me.m_statusForm Is Nothing Then
                'フォーム終了フラグをTrue
                closing = True
                ' The form's Close runs on the dialog's thread. closing must be True first, or
                ' form_Closing would cancel it.
                Me.m_statusForm.Invoke(New System.Windows.Forms.MethodInvoker(AddressOf Me.m_statusForm.Close))
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Public Sub Show(ByVal owner As System.Windows.Forms.Form)

        ' A second Show throws, even after Close.
        If showed Then
            Throw New Exception("ダイアログは一度表示されています。")
        End If

        Me.showed = True
        startEvent = New ManualResetEvent(False)
        ownerForm = owner
        thread = New System.Threading.Thread(AddressOf Run)

        'バックグラウンドスレッドで動作
        thread.IsBackground = True
        thread.Start()

        ' WaitOne returns only after form_Activated has run, so the form exists and is shown
        ' before any setter or Close is called.
        startEvent.WaitOne()
        startEvent.Close()

    End Sub

    Public Sub Show()
        Show(Nothing)
    End Sub

    '初期化
    Private Sub Run()
        Try
            Me.m_statusForm = New FrmProgress()
            Me.m_statusForm.Text = _title
            AddHandler m_statusForm.Closing, AddressOf form_Closing
            AddHandler m_statusForm.Activated, AddressOf form_Activated
            Me.m_statusForm.ProgressBar.Minimum = _minimum
            Me.m_statusForm.ProgressBar.Maximum = _maximum
            ' The bar starts from _value (0) and the current _minimum and _maximum; later changes
            ' arrive through Invoke.
            Me.m_statusForm.ProgressBar.Value = _value

            'オーナー指定時は表示位置をオーナー中央にする
            If Not Me.ownerForm Is Nothing Then
                Me.m_statusForm.StartPosition = System.Windows.Forms.FormStartPosition.Manual
                ' Example: an owner with Left 100 and Width 800 and a 300-wide dialog give Left
                ' 100 + 500 \ 2 = 350; Top is worked out the same way from the heights.
                Me.m_statusForm.Left = Me.ownerForm.Left + (Me.ownerForm.Width - Me.m_statusForm.Width) \ 2
                Me.m_statusForm.Top = Me.ownerForm.Top + (Me.ownerForm.Height - Me.m_statusForm.Height) \ 2
            End If

            ' ShowDialog runs this thread's message loop until Close, and the form is disposed
            ' here once it returns.
            Me.m_statusForm.ShowDialog()
            Me.m_statusForm.Dispose()

        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Private Sub SetProgressValuePercent()
        Me.m_statusForm.ProgressBar.Value = Me.m_ValuePercent
    End Sub

    Private Sub SetMsgValue()
        Me.m_statusForm.LblMsg.Text = Me._setMsg
    End Sub

    Private Sub ProgressClose()
        showed = False
        m_statusForm.Close()
    End Sub

    ''' <summary>
    ''' Without Show there is no form, and after Close the form's own thread disposes it.
    ''' </summary>
    Public Sub Dispose() Implements System.IDisposable.Dispose
        If Me.m_statusForm IsNot Nothing AndAlso Not closing Then
            Me.m_statusForm.Invoke(New System.Windows.Forms.MethodInvoker(AddressOf Me.m_statusForm.Dispose))
        End If
    End Sub

    Private Sub SetTitle()
        If Not Me.m_statusForm Is Nothing And Not Me.m_statusForm.IsDisposed Then
            Me.m_statusForm.Text = _title
        End If
    End Sub

    Private Sub SetProgressMaximum()
        If Not Me.m_statusForm Is Nothing And Not Me.m_statusForm.IsDisposed Then
            Me.m_statusForm.ProgressBar.Maximum = _maximum
        End If
    End Sub

    Private Sub SetProgressMinimum()
        If Not Me.m_statusForm Is Nothing And Not Me.m_statusForm.IsDisposed Then
            Me.m_statusForm.ProgressBar.Minimum = _minimum
        End If
    End Sub

    Private Sub form_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
        If Not closing Then
            ' Cancels every close that Close did not start, such as the user's close button.
            e.Cancel = True
        End If
    End Sub

    Private Sub form_Activated(ByVal sender As Object, ByVal e As System.EventArgs)
        ' The handler removes itself so that only the first activation sets startEvent, which Show
        ' closes right after its wait.
        RemoveHandler m_statusForm.Activated, AddressOf form_Activated
        startEvent.Set()
    End Sub
End Class
