<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the script as the host loads it, in a game of its own: an AppDomain whose folder is a copy of
''' the tests' one, with the script, its settings and its files.
''' </summary>
Public Module Play
    Public LastGame As AppDomain

    ''' <summary>Puts a tank beside the player (#1) as #2 and takes it over.</summary>
    Public Const TakeOver As String = "vehicle tank
enter
wait 300
"

    ''' <summary>
    ''' The copy; each setting given as "name=value" replaces the shipped one.
    ''' </summary>
    Public Function Install(ByVal ParamArray settings As String()) As String
        Dim bin As String = AppDomain.CurrentDomain.BaseDirectory
        Dim folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "TankVStyle-" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(IO.Path.Combine(folder, "TankVStyle"))
        For Each file As String In IO.Directory.GetFiles(bin).Concat(IO.Directory.GetFiles(IO.Path.Combine(bin, "TankVStyle")))
            IO.File.Copy(file, IO.Path.Combine(folder, file.Substring(bin.Length).TrimStart(IO.Path.DirectorySeparatorChar)))
        Next
        Dim ini As String = IO.Path.Combine(folder, "TankVStyle.ini")
        IO.File.WriteAllLines(ini, IO.File.ReadAllLines(ini).Select(Function(l) If(settings.FirstOrDefault(Function(s) l.StartsWith(s.Split("="c)(0) & "=")), l)))
        Return folder
    End Function

    Public Function StartIn(ByVal folder As String) As Host
        LastGame = AppDomain.CreateDomain(folder, Nothing, New AppDomainSetup With {.ApplicationBase = folder})
        Dim host As Host = CType(LastGame.CreateInstanceAndUnwrap(GetType(Host).Assembly.FullName, GetType(Host).FullName), Host)
        host.Start(IO.Path.Combine(folder, "TankVStyle.dll"))
        Return host
    End Function

    Public Function Start(ByVal ParamArray settings As String()) As Host
        Return StartIn(Install(settings))
    End Function
End Module
