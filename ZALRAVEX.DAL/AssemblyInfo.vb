Option Strict Off
Option Explicit On

Imports System.Reflection
Imports System.Runtime.InteropServices

' 有关程序集的常规信息通过以下特性集
' 控制。更改这些特性的值可修改与程序集相关的信息。

' 检查 Assembly 特性的值

' 将 ComVisible 设置为 false 使此程序集中的类型
' 对 COM 组件不可见。  如果需要从 COM 访问此程序集中的类型，
' 请将此类型的 ComVisible 特性设置为 True。

<Assembly: AssemblyTitle("ZALRAVEX.DAL")> 
<Assembly: AssemblyDescription("")> 
<Assembly: AssemblyCompany("Contoso")> 
<Assembly: AssemblyProduct("ZALRAVEX.DAL")> 
<Assembly: AssemblyCopyright("Copyright © Contoso 2011")> 
<Assembly: AssemblyTrademark("")> 

<Assembly: ComVisible(False)> 

'The following GUID is for the ID of the typelib if this project is exposed to COM
<Assembly: Guid("0beab482-0551-45a3-831a-f28ae9cb49bd")> 

' 程序集的版本信息由下面四个值组成: 
'
'      主版本
'      次版本
'      内部版本号
'      修订号
'
' 可以指定所有这些值，也可以使用“修订号”和“内部版本号”的默认值。

<Assembly: AssemblyVersion("2.9.3.16")> 
<Assembly: AssemblyFileVersion("2.9.3.16")> 
