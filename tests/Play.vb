<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the script as the host loads it, in a game of its own (an AppDomain), from its own copy of
''' the script's folder.
''' </summary>
Public Module Play
    ''' <summary>
    ''' A copy of the script, its settings and files; each setting given as "name=value" replaces the
    ''' shipped one.
    ''' </summary>
    Public Function Install(ByVal ParamArray settings As String()) As String
        Dim bin As String = AppDomain.CurrentDomain.BaseDirectory
        Dim folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "TankVStyle-" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(IO.Path.Combine(folder, "TankVStyle"))
        For Each file As String In IO.Directory.GetFiles(IO.Path.Combine(bin, "TankVStyle")).Concat({IO.Path.Combine(bin, "TankVStyle.dll")})
            IO.File.Copy(file, file.Replace(bin, folder & IO.Path.DirectorySeparatorChar))
        Next
        IO.File.WriteAllLines(IO.Path.Combine(folder, "TankVStyle.ini"), IO.File.ReadAllLines(IO.Path.Combine(bin, "TankVStyle.ini")).Select(Function(l) If(settings.FirstOrDefault(Function(s) l.StartsWith(s.Split("="c)(0) & "=")), l)))
        Return folder
    End Function

    Public Function StartIn(ByVal folder As String) As Host
        Dim game As AppDomain = AppDomain.CreateDomain(folder, Nothing, AppDomain.CurrentDomain.SetupInformation)
        Dim host As Host = CType(game.CreateInstanceFromAndUnwrap(GetType(Host).Assembly.Location, GetType(Host).FullName), Host)
        host.Start(IO.Path.Combine(folder, "TankVStyle.dll"))
        Return host
    End Function

    Public Function Start(ByVal ParamArray settings As String()) As Host
        Return StartIn(Install(settings))
    End Function
End Module
