' The Outlook stand-in host's console (not Outlook): reads commands from a script file (first argument) or
' standard input, runs each through Host.Execute and prints what happens as it happens.
Imports System.IO

Namespace OutlookHost

    Public Module Program
        Public Const Usage As String =
"Commands (one a line, '#' starts a comment, ""double quotes"" group words):
  account <name> <address> <exchange|delegate|archive|pop3|imap|pst|eas> [user name]
  contact <name> <address>
  group <name> <member,member,...> [address]       (no address: a contact group to expand)
  offline on|off          hold on|off (SendAndReceive leaves the Outboxes alone)
  start [addin.dll]       (otherwise done by the first command that needs the add-in)
  list [<account>[/<folder>...]]
  select <account>/<folder> [n ...]                 (SelectionChange)
  open <account>/<folder> <n> | open <n> | open selected
  new
  set to|cc|bcc|subject|body|html|account|sensitivity|categories <value>
  attach <file>     save     close [save|discard]     send
  inline reply|replyall|forward
  receive <account> [from=..] [subject=..] [body=..] [html=..] [to=..] [cc=..] [attach=<file>]... [class=..] [sensitivity=..] [hidden=1]
  ribbon explorer|read|compose
  click [explorer:|read:|compose:]<controlId> [true|false]
  openatt <n>     wait <seconds>
  reply <subject> <body> <recipients>              (CreateSelnemexReply through the add-in object)
  answer <Yes|No|OK|Cancel|Retry|Ignore|Abort|file:<path>|form:name=value;...;Button>
  quit"

        <STAThread>
        Public Function Main(args As String()) As Integer
            If args.Length > 0 AndAlso (args(0) = "-h" OrElse args(0) = "--help") Then
                Console.WriteLine(Usage)
                Return 0
            End If
            Console.OutputEncoding = New Text.UTF8Encoding(False)
            Dim host As New Host()
            host.Output = Sub(line) Console.WriteLine(line)
            Using input As TextReader = If(args.Length > 0, New StreamReader(args(0)), Console.In)
                Do
                    Dim line = input.ReadLine()
                    If line Is Nothing Then Exit Do
                    host.Execute(line)
                Loop Until host.HasQuit
            End Using
            If host.Started AndAlso Not host.HasQuit Then host.Quit()
            Console.Out.Flush()
            Environment.Exit(0)
            Return 0
        End Function
    End Module
End Namespace
