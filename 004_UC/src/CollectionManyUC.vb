' Keeps a Visual Basic Collection of ClassUC entries, each pairing a key, a UCModbusNet control, a
' window handle and a previous window procedure. Add builds and stores an entry, optionally under
' a string key, while Item and Remove find entries by key or position. Every member catches its
' own exceptions and raises the private errortrt event with the HRESULT, the message and a context
' string made of a prefix and the method name.
Imports System.Runtime.InteropServices

Friend Class CollectionManyUC
    Private mCol As Collection
    Private ddsErrContext As String
    Private messageDDSErrContext As String

    'Error handler 
    Private Event errortrt(ByVal ErrorNumber As String, ByVal ErrDescription As String, ByVal location As String)

    Public Sub New()
        Try
            ' The prefix is built once here and reused by every error handler, which appends only
            ' the current method name.
            messageDDSErrContext = My.Application.Info.AssemblyName & "_Version_" & My.Application.Info.Version.ToString() & "_" & ToString() & "_"

            mCol = New Collection
        Catch e As Exception
            ' If building the prefix itself failed, it is still Nothing, so an empty string is
            ' used in its place.
            ddsErrContext = IIf(messageDDSErrContext IsNot Nothing, messageDDSErrContext, "") & System.Reflection.MethodBase.GetCurrentMethod().Name
            RaiseEvent errortrt(Marshal.GetHRForException(e).ToString(), e.Message, ddsErrContext)
        End Try

    End Sub

    Public Function Add(ByVal Key As String, ByVal UC As UCModbusNet, ByVal hWnd As Int32, ByVal lpPrevWndProc As UCModbusNet.aWndProc, Optional ByVal sKey As String = "") As ClassUC
        Try
            Dim objNewMember As ClassUC
            objNewMember = New ClassUC

            'set the properties passed into the method
            objNewMember.Key = Key
            If IsReference(UC) Then objNewMember.UC = UC Else objNewMember.UC = UC
            objNewMember.hWnd = hWnd
            objNewMember.lpPrevWndProc = lpPrevWndProc

            ' An empty sKey stores the entry without a key, so it can only be reached by position.
            ' A duplicate sKey makes Collection.Add throw, and the handler then returns Nothing.
            If Len(sKey) = 0 Then
                mCol.Add(objNewMember)
            Else
                mCol.Add(objNewMember, sKey)
            End If

            'return the object created
            Add = objNewMember
            objNewMember = Nothing

        Catch e As Exception
            Add = Nothing
            ddsErrContext = messageDDSErrContext & System.Reflection.MethodBase.GetCurrentMethod().Name
            RaiseEvent errortrt(Marshal.GetHRForException(e).ToString(), e.Message, ddsErrContext)
        End Try
    End Function

    Public Sub Remove(ByVal vntIndexKey As Object)
        Try
            ' A String is treated as a key, and anything else is converted to a position.
            ' Collection positions start at 1, so Remove(1) drops the first entry added.
            If TypeOf vntIndexKey Is String Then
                mCol.Remove(CStr(vntIndexKey))
            Else
                mCol.Remove(CInt(vntIndexKey))
            End If

        Catch e As Exception
            ddsErrContext = messageDDSErrContext & System.Reflection.MethodBase.GetCurrentMethod().Name
            RaiseEvent errortrt(Marshal.GetHRForException(e).ToString(), e.Message, ddsErrContext)
        End Try
    End Sub

    Public ReadOnly Property Item(ByVal vntIndexKey As Object) As ClassUC
        Get
            Try
                ' The argument goes unchanged to Collection.Item, which accepts either a string
                ' key or a numeric position.
                Item = mCol.Item(vntIndexKey)

            Catch e As Exception
                Item = Nothing
                ddsErrContext = messageDDSErrContext & System.Reflection.MethodBase.GetCurrentMethod().Name
                RaiseEvent errortrt(Marshal.GetHRForException(e).ToString(), e.Message, ddsErrContext)
            End Try
        End Get

    End Property

    Public ReadOnly Property Count() As Long
        Get
            Try
                Count = mCol.Count

            Catch e As Exception
                ' On failure the count reads as 0 rather than throwing.
                Count = 0
                ddsErrContext = messageDDSErrContext & System.Reflection.MethodBase.GetCurrentMethod().Name
                RaiseEvent errortrt(Marshal.GetHRForException(e).ToString(), e.Message, ddsErrContext)
            End Try
        End Get


    End Property

    Private Sub terminate()

        ' Errors while releasing the collection are ignored.
        On Error Resume Next

        mCol = Nothing

    End Sub

End Class
