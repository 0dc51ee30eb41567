' Describes one window by unique tag, class name, load timing and open mode; CreateInstance builds
' the window by reflection and keeps it in WindowInstance.
Imports System.Windows

Public Class WindowInfo
    ' ウィンドウの基本情報を保持するクラス
    ' 起動に関する情報を保持する
    Public Sub New(Tag As String, ClassName As String, LoadTiming As String, OpenMode As String)
        Me.Tag = Tag                    ' WindowのTag名は名前管理の都合上、一意でなければならない
        Me.ClassName = ClassName
        Me.LoadTiming = LoadTiming
        Me.OpenMode = OpenMode
    End Sub

    Public Tag As String           ' ウィンドウへのリファレンスをHashtableを通じて取得するためのキー
    Private ClassName As String     ' Windowのクラス名。名前空間の部分は省略する
    Public LoadTiming As String
    Public OpenMode As String       ' MDI open, modeless open, modal open

    Public WindowInstance As Window

    Public Function CreateInstance(ParamArray ArgumentArray As Object()) As Window
        ' このメソッドは、Windowの起動時にのみ使用される
        Try
            ' The type is looked up in this class's own namespace, e.g. ClassName LOGMSG becomes
            ' that namespace plus ".LOGMSG"; any failure, including a name that does not resolve,
            ' returns Nothing and leaves WindowInstance unchanged.
            WindowInstance = System.Activator.CreateInstance(Type.GetType(Me.GetType.Namespace & "." & ClassName), ArgumentArray)
            Return WindowInstance
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
End Class
