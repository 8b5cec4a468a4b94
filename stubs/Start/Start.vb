' The start: does the deployment host's part in one build of a setup project, with the stand-in site and
' plug-ins, and prints each build error that the plug-in reported and the bootstrapper setting after it.
' Arguments: the MSI output file, the MSI's language ID, mandatory or autodetect, the product name ("" for
' none), then the launch conditions: fx for a .NET Framework one, anything else a condition string.
Imports DeploymentLib
Imports DeployPluginsLib
Imports DeploymentHost

Module Start

    Sub Main(ByVal args() As String)
        Dim sOutputFileName As String = IO.Path.GetFullPath(args(0))
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(sOutputFileName))

        Dim site As New PlugInSite
        Dim bootstrapper As New MsiBootstrapperPlugIn With {
            .IncludeBootstrapper = [Enum].Parse(GetType(vsdBootStrapperType), "vsdBootStrapper" & args(2), True)}
        site.PlugIns.Add("MsiBootstrapper", bootstrapper)
        site.PlugIns.Add("LaunchCondition", New LaunchConditionPlugIn(args.Skip(4).Select(
            Function(c) If(c = "fx", CObj(New FXLaunchCondition), New LaunchCondition(c))).ToArray()))
        site.PlugIns.Add("Product", New ProductPlugIn(args(3)))

        ' The host hands the output path in Windows form.
        Dim buildManager As New VsdMsiBuildManager With {
            .LanguageID = CInt(args(1)), .OutputFilename = sOutputFileName.Replace("/", "\")}
        Dim plugIn As New FxMdacPlugIn.FxMdacPlugIn
        plugIn.SetPlugInSite(site)
        plugIn.Build(buildManager, Nothing)
        plugIn.Link(buildManager, Nothing)

        For Each e As BuildError In site.BuildErrors
            Console.WriteLine("{0} {1}: {2}", e.Priority, e.Code, e.Message)
        Next
        Console.WriteLine("Bootstrapper: {0}", bootstrapper.IncludeBootstrapper)
    End Sub

End Module
