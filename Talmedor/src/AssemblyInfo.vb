Imports System.Reflection
Imports System.Resources
Imports System.Runtime.InteropServices

' Allgemeine Informationen über eine Assembly werden über folgende Attribute gesteuert. Um die 
' Informationen zu ändern, die mit einer Assembly verknüpft sind, ändern Sie die Werte dieser
' Attributwerte vorhandenen info.
<Assembly: AssemblyTitle("Talmedor")>
<Assembly: AssemblyDescription("Industriesoftware zur Produktionsüberwachung")>
<Assembly: AssemblyCompany("MELMENIA")>
<Assembly: AssemblyProduct("Talmedor")>
<Assembly: AssemblyCopyright("Copyright © MELMENIA 2010 - 2016")>
<Assembly: AssemblyTrademark("")>
<Assembly: AssemblyCulture("")>
' Wenn COM-sichtbar auf falsch festgelegt ist, sind die Typen dieser Assembly nicht sichtbar
' COM-Komponenten sind parametrisierten TRUE-Attribut auf der Art, die siehe.
<Assembly: ComVisible(True)>

'Um mit dem Erstellen übersetzbarer Anwendungen zu beginnen, setzen Sie <UICulture>auf die Ländereinstellung ".config" 
' in der .vbproj-Datei, die Sie verwenden. Wenn Sie zum Beispiel Deutsch (Deutschland)
'im Quellcode verwenden, setzen Sie <UICulture> unter <PropertyGroup> in der .vbproj-Datei auf "de-DE". Ersetzen
'Sie danach die nachstehende Zeile: 
'<Assembly: NeutralResourcesLanguage("de-DE", UltimateResourceFallbackLocation.Satellite)>
<Assembly: NeutralResourcesLanguage("de")>
<Assembly: CLSCompliant(True)>

'Versionsinformationen für eine Assembly bestehen aus den folgenden vier Werten:
'
'      Hauptversion
'      Nebenversion 
'	   Buildnummer
'      Revision
'
'Sie können alle Werte oder Standardwerte für die Build- und Revisionsnummern angeben, 
'indem Sie "*" verwenden:


<Assembly: AssemblyVersion("1.4.5.0")> 
<Assembly: AssemblyFileVersion("1.4.5.0")>
