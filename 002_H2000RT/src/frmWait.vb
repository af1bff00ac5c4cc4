Imports System.Threading

''' <summary>
''' Waiting window for a held printer: a worker thread polls the shared lock and closes the form
''' with a result once the lock call succeeds.
''' </summary>
Public Class frmWait
    Private thrThread As Thread
    Private objLock As clsLockRtPrinter
    Private Lock As Boolean

    ''' <summary>
    ''' Lock is passed unchanged to every LockRtPrinter call.
    ''' </summary>
    Public Sub New(ByVal objLock As clsLockRtPrinter, ByVal Lock As Boolean)

        ' The InitializeComponent() call is required for Windows Forms designer support.
        InitializeComponent()
        Me.objLock = objLock
        Me.Lock = Lock
        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' The poll starts only once the form is visible, so setting DialogResult has a shown dialog to
    ''' close.
    ''' </summary>
    Private Sub frmWait_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        thrThread = New Thread(AddressOf WaitLockFile)
        ' A background thread does not keep the application from exiting.
        thrThread.IsBackground = True
        thrThread.Start()
    End Sub

    ''' <summary>
    ''' Only Nothing or True closes the form; False is ignored and the form stays open.
    ''' </summary>
    Private Sub HandleLockedUnlocked(ByVal bSuccess As Boolean?) Handles Me.FileLockedUnlocked
        If IsNothing(bSuccess) Or bSuccess.Equals(True) Then
            FrmClose(bSuccess)
        End If
    End Sub


    Private Sub WaitLockFile()
        Dim bSuccess As Boolean

        ' The lock is retried every 100 ms, and the loop ends when LockRtPrinter returns True,
        ' or without a try once the form has been closed and disposed.
        Do
            Thread.Sleep(100)
            If Me.IsDisposed Then Exit Sub
            bSuccess = objLock.LockRtPrinter(Lock, False, False)
        Loop Until bSuccess

        ' The event is raised on the worker thread, so the handler runs there too.
        RaiseEvent FileLockedUnlocked(bSuccess)
    End Sub


    Public Event FileLockedUnlocked(ByVal bSuccess As Boolean?)
    Private Delegate Sub DelFrmClose(ByVal bSuccess As Boolean?)
    Private Sub FrmClose(ByVal bSuccess As Boolean?)
        ' Form members must be changed on the UI thread, so a call from the worker is marshalled
        ' with Invoke.
        If Me.InvokeRequired Then
            Dim del As New DelFrmClose(AddressOf HandleFrmClose)
            Me.Invoke(del, New Object() {bSuccess})
        Else
            HandleFrmClose(bSuccess)
        End If
    End Sub

    Private Sub HandleFrmClose(ByVal bSuccess As Boolean?)
        ' Setting DialogResult closes a modal form: Nothing gives Abort, True gives OK and False
        ' gives Cancel.
        If IsNothing(bSuccess) Then
            Me.DialogResult = System.Windows.Forms.DialogResult.Abort
        Else
            If bSuccess.Equals(True) Then
                Me.DialogResult = System.Windows.Forms.DialogResult.OK
            Else
                Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
            End If

        End If
    End Sub
End Class
