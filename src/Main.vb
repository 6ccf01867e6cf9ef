Imports System.Console
Module Main
    ''' <summary>
    ''' The one AutocadCom instance shared by every command, so a connection made by one command
    ''' carries over to the next.
    ''' </summary>
    Dim mycad As AutocadCom = New AutocadCom
    Dim s As String
    ''' <summary>
    ''' Caches whether the last GetCadApp call succeeded; commands other than getCad and getCad1
    ''' reconnect only while this is False.
    ''' </summary>
    Dim cadOk As Boolean

    <STAThread()>
    Public Sub Main()
        WriteLine("This is Autocad interface,by jdoe,Example University.")
        Dim arg As String
        ' Each command-line argument runs as one complete command; if any were given, the program
        ' ends after them and never enters the interactive loop.
        For Each arg In My.Application.CommandLineArgs
            autocad(arg)
            ' Pumps queued Windows messages on this STA thread several times before the next
            ' command runs.
            System.Windows.Forms.Application.DoEvents()
            System.Windows.Forms.Application.DoEvents()
            System.Windows.Forms.Application.DoEvents()
            System.Windows.Forms.Application.DoEvents()
        Next
        If My.Application.CommandLineArgs.Count > 0 Then End

        While True
            WriteLine("please input command:")
            s = ReadLine()
            ' ReadLine returns Nothing at end of input, which ends the program.
            If s Is Nothing Then End

            autocad(s)
            System.Windows.Forms.Application.DoEvents()
            System.Windows.Forms.Application.DoEvents()
            System.Windows.Forms.Application.DoEvents()
            System.Windows.Forms.Application.DoEvents()
        End While

    End Sub
    ''' <summary>
    ''' Splits the command on commas, with the first field as its name. A first Select secures the
    ''' AutoCAD connection and a second dispatches the work. getCad and getCad1 always reconnect and
    ''' report, then match nothing in the dispatch.
    ''' </summary>
    Public Sub autocad(ByVal command As String)
        If command = "exit" Then
            End
        End If

        ' "hi!" is not one of the getCad names, so it still passes the connection check and can
        ' also print ERR.
        If command = "hi!" Then
            WriteLine(command + ",OK")
        End If
        'command为输入指令,split as parameter spliter
        Dim words() As String = Split(command, ",")
        'words是输入参数,第一个参数是命令,后面为实际命令
        Select Case words(0)
            Case "getCad"
                cadOk = mycad.GetCadApp()
                If cadOk = True Then
                    WriteLine(words(0) + ",OK")
                Else
                    WriteLine(words(0) + ",ERR")
                End If

            Case "getCad1"
                cadOk = mycad.GetCadApp()
                If cadOk = True Then
                    WriteLine(words(0) + ",OK")
                Else
                    WriteLine(words(0) + ",ERR")
                End If

            Case Else '其他命令须先检查cad是否可用
                If cadOk = False Then
                    cadOk = mycad.GetCadApp()
                    If cadOk = False Then
                        WriteLine(words(0) + ",ERR,AutoCad不可用")
                        Exit Sub
                    End If
                End If

        End Select

        Select Case words(0)
            Case "getLayerNames"
                WriteLine(words(0) + ",OK," + mycad.getLayerNames())
            Case "addLayer"
                ' Fields after the layer name are ignored.
                If words.Count < 2 Then
                    WriteLine(words(0) + ",Err")
                    Exit Select
                End If

                mycad.Addlayer(words(1))
                WriteLine(words(0) + ",OK")
            Case "getEntities"
                If words.Count < 5 Then
                    WriteLine(words(0) + ",Err")
                    Exit Select
                End If
                ' Val reads a leading number, so a non-numeric field becomes 0; for example
                ' "getEntities,L1,3,x,y" passes 3 and 0.
                mycad.writeAutoCad(words(1), CInt(Val(words(2))), CInt(Val(words(3))), words(4))
                mycad.writeAutoCad("Console", 0, -1, "0")
                WriteLine(words(0) + ",OK")
            Case "draw"
                ' draw and zoom2p hand the whole unsplit command to AutocadCom, so their fields
                ' are parsed there.
                mycad.AddEntity(command)
                WriteLine(words(0) + ",OK")
            Case "newDocument"
                mycad.newDocument()
                WriteLine(words(0) + ",OK")
            Case "zoomAll"
                mycad.zoomAll()
                WriteLine(words(0) + ",OK")
            Case "zoom2p"
                mycad.zoom2Points(command)
                WriteLine(words(0) + ",OK")
            Case "update"
                mycad.update()
                WriteLine(words(0) + ",OK")
            Case Else

        End Select

    End Sub

End Module
