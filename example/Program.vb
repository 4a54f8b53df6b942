''' <summary>
''' Finds a Propeller chip and downloads a compiled image to it: FILE [RAM|EEPROM|EEPROM_RUN] [RULES].
''' </summary>
Module Program
    Sub Main(ByVal args As String())
        ' With no arguments only the usage line prints.
        If args.Length = 0 Then
            Console.WriteLine("Usage: FILE [RAM|EEPROM|EEPROM_RUN] [RULES]")
            Return
        End If
        Using Loader As New PropLib
            ' A third argument sets search mode 2, whose rule text names ports and ranges such as
            ' "COM 8-11".
            If args.Length > 2 Then
                Loader.SearchSerial = 2
                Loader.SearchSerialMode = args(2)
            End If
            Console.WriteLine("Ports: " & Loader.GetComPorts(False))
            ' True lists the ports the search rules pick; False lists the ports present.
            Console.WriteLine("Scanned: " & Loader.GetComPorts(True))
            Dim Found As PropLib.PropellerVerson = Loader.GetPropVersion()
            If Found.ComPort = -1 Then
                Console.WriteLine("No Propeller answered.")
            Else
                Console.WriteLine("Propeller version " & Found.PropVerson & " on COM" & Found.ComPort)
            End If
            Dim Mode As PropLib.LoadType = PropLib.LoadType.RAM
            ' Case is ignored; an unknown mode name throws.
            If args.Length > 1 Then Mode = [Enum].Parse(Of PropLib.LoadType)(args(1), True)
            Loader.Download(args(0), Mode)
        End Using
    End Sub
End Module
