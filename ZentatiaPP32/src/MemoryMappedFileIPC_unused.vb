Imports System.IO.MemoryMappedFiles
Imports System.Threading
Imports System.Runtime.InteropServices.ComTypes
Imports Microsoft.Win32.SafeHandles
Imports System.Text

''' <summary>
''' Serves Version and Solve requests through a named memory-mapped file and a named event shared
''' with a client process.
''' </summary>
Public Class MemoryMappedFileIPC_unused
    Private memoryMappedFile As MemoryMappedFile
    Private dataAvailableEvent As EventWaitHandle
    Private ipcName As String
    Private VersionFunc As Func(Of String)
    Private SolveFunc As Func(Of String, String)

    Public Sub New(mipcName As String, mVersionFunction As Func(Of String), mSolveFunction As Func(Of String, String))
        Me.ipcName = mipcName
        ' Layout: an Int32 length at offset 0, then ASCII bytes from offset 4. A 1024-byte map
        ' leaves room for at most 1020 payload bytes.
        memoryMappedFile = MemoryMappedFile.CreateNew(ipcName, 1024) ' Adjust the size as needed
        ' Create a named event for signaling data availability
        dataAvailableEvent = New EventWaitHandle(False, EventResetMode.AutoReset, "Global\ZentatiaPP32Event")
        Me.VersionFunc = mVersionFunction
        Me.SolveFunc = mSolveFunction

    End Sub

    Public Sub StartListening()
        Try
            Dim ReturnMessage As String = ""
            ' Only an exception ends this loop; it then prints the message and returns.
            Do
                ' Wait until notified that data is available
                dataAvailableEvent.WaitOne() ' will pause until an event 'signalled' 

                ReturnMessage = ""

                ' Open a memory-mapped view to read data
                Using view = memoryMappedFile.CreateViewAccessor()
                    ' Read data from the memory-mapped file
                    Dim dataLength As Integer = view.ReadInt32(0)
                    ' A length of 0 gives an empty request. A negative length, or one over 1020,
                    ' throws and stops listening.
                    Dim buffer As Byte() = New Byte(dataLength - 1) {}
                    view.ReadArray(4, buffer, 0, dataLength)

                    ' Deserialize the data
                    Dim data As String = System.Text.Encoding.ASCII.GetString(buffer)

                    ' act on the command received from the client
                    If data.ToUpper = "VERSION" Then
                        ReturnMessage = VersionFunc.Invoke()
                    ElseIf data.ToUpper.Contains("SOLVE") Then
                        ReturnMessage = SolveFunc.Invoke(data)

                    End If
                    ' send return message back to the client
                    SendMessage(ReturnMessage, view)

                End Using
                ' Signal the event to indicate completion of processing
                dataAvailableEvent.Set()
            Loop

        Catch ex As Exception
            Console.WriteLine("Error: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Overwrites the request in place. Characters outside ASCII are encoded as '?'. A reply over
    ''' 1020 bytes throws, is caught and printed, and the request bytes stay in the map.
    ''' </summary>
    Public Sub SendMessage(message As String, accessor As MemoryMappedViewAccessor)
        Try
            ' Serialize the message
            Dim serializedMessage As Byte() = System.Text.Encoding.ASCII.GetBytes(message)

            ' Write the data length first
            accessor.Write(0, serializedMessage.Length)

            ' Write the serialized message
            accessor.WriteArray(4, serializedMessage, 0, serializedMessage.Length)

        Catch ex As Exception
            Console.WriteLine("Error sending message to client: " & ex.Message)
        End Try

    End Sub

End Class
