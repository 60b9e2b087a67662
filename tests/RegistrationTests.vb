Option Compare Text
Option Strict Off
Option Explicit On

''' <summary>
''' Registering, removing and merging the example collections through the stand-in service, then
''' the rules those jobs rest on.
''' </summary>
Public Class RegistrationTests

    ''' <summary>
    ''' Registers parent.HxC first, because the plug-in step of child.HxC needs Example.Parent to be
    ''' a registered namespace already; both runs must exit 0.
    ''' </summary>
    Private Shared Sub RegisterExample(ByVal folder As ProgramFolder, Optional ByVal arguments As String = "child.HxC")
        Assert.Equal(0, folder.Run("parent.HxC").ExitCode)
        Assert.Equal(0, folder.Run(arguments).ExitCode)
    End Sub

    <Fact>
    Public Sub RegistersNamespaceTitleFilterAndPlugIn()
        Using folder As New ProgramFolder
            RegisterExample(folder)
            ' Under Mono, folder.File joins with forward slashes, so the expected path is
            ' rewritten with backslashes to the form the registration file should hold; Registered
            ' counts the lines that start with these fields.
            Assert.Equal(1, folder.Registered("namespace", "Example.Child", folder.File("child.HxC").Replace("/", "\")))
            ' A title record holds the namespace, the unique ID, language ID 1033 as text, and
            ' then the title file.
            Assert.Equal(1, folder.Registered("title", "Example.Child", "ExampleChild", "1033", folder.File("child.HxS").Replace("/", "\")))
            ' The doubled quotes make the query string "DocSet"="ExampleChild".
            Assert.Equal(1, folder.Registered("filter", "Example.Child", "Example Child only", """DocSet""=""ExampleChild"""))
            ' The plug-in fields run child namespace, parent namespace, parent contents file, then
            ' child contents file.
            Assert.Equal(1, folder.Registered("plugin", "Example.Child", "Example.Parent", "parent.HxT", "child.HxT"))
        End Using
    End Sub

    <Fact>
    Public Sub RemovesNamespaceTitleFilterAndPlugIn()
        Using folder As New ProgramFolder
            RegisterExample(folder)
            ' The switches n, p, f and t ask for removal of the namespace, plug-in, filter and
            ' title.
            Dim result = folder.Run("-npft child.HxC")
            Assert.Equal(0, result.ExitCode)
            Assert.Contains("Succeeded: Remove namespace: Example.Child", result.Output)
            ' Only the kind and the namespace are matched, so every record of each kind for
            ' Example.Child must be gone.
            For Each kind As String In {"namespace", "title", "filter", "plugin"}
                Assert.Equal(0, folder.Registered(kind, "Example.Child"))
            Next
            Assert.Equal(1, folder.Registered("namespace", "Example.Parent"))
            ' A namespace name alone is enough to remove the namespace.
            folder.HxC("name.HxC", "NamespaceName", "Example.Parent")
            ' name.HxC gives no collection file, so this shows that removal needs only the
            ' namespace name.
            Assert.Equal(0, folder.Run("-n name.HxC").ExitCode)
            Assert.Equal(0, folder.Registered("namespace", "Example.Parent"))
        End Using
    End Sub

    <Fact>
    Public Sub MergesThisNamespaceAndParentsAfterRegisterButOnlyParentsAfterRemove()
        Using folder As New ProgramFolder
            ' A switch's letters inside the file name stay part of the name.
            IO.File.Copy(folder.File("child.HxC"), folder.File("child-merged.HxC"))
            ' Registering with -m should add one merge record for the child and one for its
            ' parent.
            RegisterExample(folder, "-m child-merged.HxC")
            Assert.Equal(1, folder.Registered("merge", "Example.Child"))
            Assert.Equal(1, folder.Registered("merge", "Example.Parent"))
            ' Merge records survive namespace removal, and each merge appends a new record, so
            ' after removal the child stays at 1 while the parent reaches 2.
            Assert.Equal(0, folder.Run("-npftm child.HxC").ExitCode)
            Assert.Equal(1, folder.Registered("merge", "Example.Child"))
            Assert.Equal(2, folder.Registered("merge", "Example.Parent"))
        End Using
    End Sub

    <Fact>
    Public Sub FailsWithoutToolData()
        Using folder As New ProgramFolder
            ' With no name and value pairs, the file holds only an empty HelpCollection element.
            folder.HxC("empty.HxC")
            Dim result = folder.Run("empty.HxC")
            Assert.Contains("Fatal Error: No valid registration details found", result.Output)
            ' 255 is the exit code these tests expect whenever the program fails.
            Assert.Equal(255, result.ExitCode)
        End Using
    End Sub

    <Fact>
    Public Sub PairsFilterPartsInEitherOrderAndDropsAnUnpairedOne()
        Using folder As New ProgramFolder
            ' The query string comes before its description and still pairs with A, while
            ' description B has no query string left to pair with.
            folder.HxC("rules.HxC", "NamespaceName", "Rules", "File_Collection", "rules.HxC",
                       "Filter_QueryString", "query A", "Filter_Description", "A",
                       "Filter_Description", "B")
            Assert.Equal(0, folder.Run("rules.HxC").ExitCode)
            Assert.Equal(1, folder.Registered("filter", "Rules", "A", "query A"))
            Assert.Equal(0, folder.Registered("filter", "Rules", "B"))
        End Using
    End Sub

    <Fact>
    Public Sub ResolvesDotDotValuesAgainstTheHxCFolder()
        Using folder As New ProgramFolder
            IO.Directory.CreateDirectory(folder.File("help"))
            IO.Directory.CreateDirectory(folder.File("titles"))
            IO.File.Move(folder.File("child.HxS"), folder.File("titles/child.HxS"))
            ' The collection file sits in help, so ../titles/child.HxS must be resolved from help
            ' and not from the working folder.
            folder.HxC("help/rules.HxC", "NamespaceName", "Rules", "File_Collection", "rules.HxC", "File_HxS", "../titles/child.HxS")
            Assert.Equal(0, folder.Run("help/rules.HxC").ExitCode)
            ' The expected unique ID is the title path without its extension, and the language ID
            ' is 0 when none is given.
            Assert.Equal(1, folder.Registered("title", "Rules", folder.File("titles/child").Replace("/", "\"), "0", folder.File("titles/child.HxS").Replace("/", "\")))
        End Using
    End Sub

    <Fact>
    Public Sub KeepsTheEarlierTitleWhenRegisteringItAgainFails()
        Using folder As New ProgramFolder
            RegisterExample(folder)
            ' With the title file gone, the service's file check throws before it replaces the
            ' record, so the earlier title record should remain.
            IO.File.Delete(folder.File("child.HxS"))
            Dim result = folder.Run("child.HxC")
            Assert.Contains("Failed: Register help file: " & folder.File("child.HxS").Replace("/", "\"), result.Output)
            Assert.Equal(255, result.ExitCode)
            Assert.Equal(1, folder.Registered("title", "Example.Child", "ExampleChild"))
        End Using
    End Sub

    <Fact>
    Public Sub FailsToPlugIntoAnUnregisteredParentButKeepsTheOtherSteps()
        Using folder As New ProgramFolder
            ' No parent is registered in this fresh folder, so only the plug-in step should fail.
            Dim result = folder.Run("child.HxC")
            Assert.Contains("Failed: Plug into namespace: Example.Parent" & Environment.NewLine & "Example.Parent is not a namespace", result.Output)
            Assert.Equal(255, result.ExitCode)
            For Each kind As String In {"namespace", "title", "filter"}
                Assert.Equal(1, folder.Registered(kind, "Example.Child"))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub FailsWithoutTheRegistrationService()
        ' HxDS.dll is not copied, so the program cannot reach the registration service.
        Using folder As New ProgramFolder(withService:=False)
            Dim result = folder.Run("child.HxC")
            Assert.Contains("Failed: Accessing hxds.dll", result.Output)
            Assert.Equal(255, result.ExitCode)
        End Using
    End Sub
End Class
