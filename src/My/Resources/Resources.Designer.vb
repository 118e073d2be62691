Option Strict On
Option Explicit On


Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("LanteRa.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Icon similar to (Icon).
        '''</summary>
        Friend ReadOnly Property zalmenia_logo() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("zalmenia_logo", resourceCulture)
                Return CType(obj, System.Drawing.Icon)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Icon similar to (Icon).
        '''</summary>
        Friend ReadOnly Property zalmenia_logo_Mask() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("zalmenia_logo_Mask", resourceCulture)
                Return CType(obj, System.Drawing.Icon)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ZalmeniaLogo() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ZalmeniaLogo", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ZalmeniaLogo2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ZalmeniaLogo2", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to ï»¿<?xml version="1.0" encoding="UTF-8"?>
        '''<html xmlns="http://www.w3.org/1999/xhtml" xmlns:h="http://java.sun.com/jsf/html" xmlns:f="http://java.sun.com/jsf/core" lang="en">
        '''	
        '''<h:form id="samples">
        '''	<table border="0">
        '''	<tr height="5" id="optionsContainer">
        '''		<td><div class="rich_navbar" style="float:left;">									
        '''					<div>
        '''						<i> 
        '''						<c:if test="#{projDetailsBB.markerSelected==false}">	
        '''						<a
        '''							href="/zalmenia/app/new_user_samples/view_all_sampl [rest of string was truncated]&quot;;.
        '''</summary>
        Friend ReadOnly Property ZalmeniaSave() As String
            Get
                Return ResourceManager.GetString("ZalmeniaSave", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Logo_whiteBG() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Logo_whiteBG", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to ï»¿<?xml version="1.0" encoding="UTF-8"?>
        '''<customUI xmlns="http://schemas.microsoft.com/office/2009/07/customui" onLoad="LoadRibbon" >
        '''	<ribbon>
        '''		<tabs>
        '''			<tab id="appZalmenia" label="Zalmenia">
        '''				<group id="Zalmenia_Setup" label="Setup">
        '''					<button id="ZalmeniaPreferences" label="Preferences" imageMso="AccessOptions" size="normal" onAction="LoadCreds"/>
        '''					<button id="ZalmeniaAbout" label="About" imageMso="Info" size="normal" onAction="AboutForm"/>
        '''				</group>
        '''			</tab>
        '''		</tabs>
        '''	</ribbon>
        '''</customUI>.
        '''</summary>
        Friend ReadOnly Property WordExcelRibbon() As String
            Get
                Return ResourceManager.GetString("WordExcelRibbon", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
