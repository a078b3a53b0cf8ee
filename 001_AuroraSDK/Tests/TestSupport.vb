Imports System.Reflection
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Tests begin behind the licence check: they log in with the layer, then make the AuroraUser
''' as Login does, through its private constructor, and put it on the thread.
''' </summary>
Public Module TestSupport

    Public Const MasterName As String = "Master"
    Public Const MasterPassword As String = "master"

    Public Function LoginAs(Optional name As String = MasterName, Optional password As String = MasterPassword) As AuroraSDK.AuroraUser
        Dim principal = ValvivioPrincipal.Login(name, password)
        Assert.NotNull(principal)
        Dim ctor = GetType(AuroraSDK.AuroraUser).GetConstructor(BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, {GetType(ValvivioPrincipal)}, Nothing)
        Dim user = CType(ctor.Invoke({principal}), AuroraSDK.AuroraUser)
        Dim lookup = GetType(AuroraSDK.AuroraUser).GetProperty("USER_LOOKUP", BindingFlags.NonPublic Or BindingFlags.Static)
        CType(lookup.GetValue(Nothing), Dictionary(Of Guid, AuroraSDK.AuroraUser))(principal.ID) = user
        Thread.CurrentPrincipal = user
        Return user
    End Function

    ''' <summary>A name no other test uses.</summary>
    Public Function NewName(prefix As String) As String
        Return prefix & "-" & Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function

    Public Function CreateSite(name As String) As Guid
        Dim id = Guid.NewGuid()
        Db.Execute("INSERT INTO site (id, name, last_update) VALUES (@p0, @p1, clock_timestamp())", id, name)
        Return id
    End Function

    ''' <summary>A user of the store with the given roles, enrolled in the given sites.</summary>
    Public Function CreateUser(name As String, password As String, roles As String(), ParamArray sites As Guid()) As Guid
        Dim id = Guid.NewGuid()
        Db.Execute("INSERT INTO app_user (id, name, password_hash, last_update) VALUES (@p0, @p1, @p2, clock_timestamp())", id, name, ValvivioPrincipal.HashPassword(name, password))
        For Each role In roles
            Db.Execute("INSERT INTO user_role (user_id, role) VALUES (@p0, @p1)", id, role)
        Next
        For Each site In sites
            Db.Execute("INSERT INTO user_site (user_id, site_id) VALUES (@p0, @p1)", id, site)
        Next
        Return id
    End Function

    ''' <summary>A bound view whose handler fails when it is told that the given property changed.</summary>
    Public Function ViewFailsOn(propertyName As String) As System.ComponentModel.PropertyChangedEventHandler
        Return Sub(sender, e)
                   If e.PropertyName = propertyName Then Throw New InvalidOperationException("The view failed.")
               End Sub
    End Function

    ''' <summary>Reading HasErrors fails with the view's exception and leaves the user on the thread.</summary>
    Public Sub FailsAndLeavesTheUser(hasErrors As Func(Of Boolean))
        Assert.Throws(Of InvalidOperationException)(Function() hasErrors())
        Assert.IsType(Of AuroraSDK.AuroraUser)(Thread.CurrentPrincipal)
    End Sub

End Module
