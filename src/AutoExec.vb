' Entry point that chooses a window from the first command-line argument, runs it on the Windows
' Forms message loop, and logs the start and the exit code.
Imports System.Reflection
Imports log4net

Module AutoExec
    <STAThread()> _
    Public Function Main(ByVal arg() As String) As Integer
        Dim logger As log4net.ILog = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType)
        Dim ver As String = CommonUtility.AppVersion.ToString
        logger.InfoFormat("Program Start[{0}] Version {1} ", [Assembly].GetExecutingAssembly.Location, ver)
        Dim RetCode As Integer = 0
        Try
            ' Must be called before any form is created, or Windows Forms throws.
            Application.SetCompatibleTextRenderingDefault(False)
            Dim objForm As Form = Nothing
            If arg.Length = 0 Then
                objForm = New MainWinEU()
            Else
                ' UCase makes the options case-insensitive, and only the first argument is
                ' examined.
                If UCase(arg(0)) = "-V1" Then
                    objForm = New MainWin()
                ElseIf UCase(arg(0)) = "-UPDATE" Then
                    If Not CommonUtility.IsAdmin() Then
                        ' 管理者権限でない場合は標準仕様
                        objForm = New MainWinEU()
                    Else
                        Dim uc As UpdateCheck = New UpdateCheck(CommonDefine.UpdateCheckFileUrl)
                        uc.CheckUpdate()
                        ' When an update is available, the update form runs as the message loop's
                        ' form with AutoUpdate set, and then the program relaunches. objForm stays
                        ' Nothing, so no main window follows here.
                        If uc.UpdateCheckResult Then
                            uc.AutoUpdate = True
                            Application.Run(uc)
                            Application.Restart()
                        Else
                            objForm = New MainWinEU()
                        End If
                    End If
                Else
                    MsgBox("不明なオプションが指定されました")
                    ' An unknown option shows a message and exits with code 1 without opening any
                    ' window.
                    RetCode = 1
                End If
            End If
            If Not IsNothing(objForm) Then
                Application.Run(objForm)
            End If
            Return RetCode
        Finally
            ' Logging in Finally records the code even when an exception escapes.
            logger.InfoFormat("Program Terminated Code:{0}", RetCode)
        End Try
    End Function
End Module
