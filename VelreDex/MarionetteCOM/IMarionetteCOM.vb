Imports System.Runtime.InteropServices

Namespace MarionetteCOM
''' <summary>
''' Because the interface is dual, VBA can call it early-bound through the vtable or late-bound by
''' name. Early-bound clients depend on the member order below and on this GUID, so append new
''' members at the end rather than inserting or reordering them.
''' </summary>
<ComVisible(True)>
<Guid("A6E1F2B8-3C47-4D9E-8B05-7F2D6C9E4A10")>
<InterfaceType(ComInterfaceType.InterfaceIsDual)>
Public Interface IMarionetteCOM

    ''' <summary>
    ''' The default port 2828 also appears in Connect and CreateFirefoxShortcut. Connect only
    ''' reaches a browser launched on the same port, so change these defaults together.
    ''' </summary>
    Function EnsureFirefoxRunning(Optional exePath As String = "", Optional profileDir As String = "", Optional port As Integer = 2828, Optional extraArgs As String = "", Optional headless As Boolean = False) As String
    ''' <summary>
    ''' The default host is the IPv4 loopback address, so Connect only reaches a browser on this
    ''' machine unless a host is passed. timeoutSec is a whole number of seconds, unlike the Single
    ''' timeouts on the wait methods at the end.
    ''' </summary>
    Function Connect(Optional host As String = "127.0.0.1", Optional port As Integer = 2828, Optional timeoutSec As Integer = 10, Optional forceReconnect As Boolean = False) As String
    ''' <summary>
    ''' Returns a String rather than a structured object, so callers must parse the text themselves.
    ''' </summary>
    Function ConnectionInfo() As String
    ''' <summary>
    ''' Returns a Boolean, whereas IsConnectedAlive further down returns its status as a String.
    ''' </summary>
    Function CheckSessionExpired() As Boolean
    Function CreateFirefoxShortcut(shortcutPath As String, Optional port As Integer = 2828, Optional profileDir As String = "") As Boolean
    Function NewSession() As String
    Function Disconnect() As String
    Function Navigate(url As String) As String
    Function Url() As String
    Function Title() As String
    Function ExecuteScript(js As String) As String
    ''' <summary>
    ''' With the defaults, a 15-second budget polled every 200 ms allows at most 15000 / 200 = 75
    ''' checks. An empty waitSel is the default, so no selector is needed to call it.
    ''' </summary>
    Function WaitListReady(Optional waitSel As String = "", Optional timeoutSec As Integer = 15, Optional pollMs As Integer = 200) As String
    ''' <summary>
    ''' The Raw finders take the locator strategy as a free string and return a String. The typed
    ''' FindElementBy* members further down return element wrappers instead.
    ''' </summary>
    Function FindElementRaw(selType As String, selector As String) As String
    Function FindElementsRaw(selType As String, selector As String) As String
    ''' <summary>
    ''' The element methods address an element by the string reference that the Raw finders return,
    ''' not by an IFirefoxWebElement.
    ''' </summary>
    Function ClickElement(elementRef As String) As String
    Function GetElementText(elementRef As String) As String
    Function SendKeysClear(elementRef As String) As String
    Function SendKeys(elementRef As String, text As String) As String
    Function SetText(elementRef As String, text As String) As String
    Function ClickByCss(selector As String) As String
    Function GetWindowHandles() As String
    Function SwitchToWindow(urlOrHandle As String) As String
    Function CloseCurrentTab() As String
    ''' <summary>
    ''' Both the command name and its parameters pass as plain strings, with the parameters written
    ''' as JSON text. Nothing in the signature checks either of them.
    ''' </summary>
    Function RawCommand(commandName As String, paramsJson As String) As String
    Function IsJQuerySelector(selector As String) As Boolean
    Function GetLastError() As String
    ''' <summary>
    ''' GetLastError and GetLastRaw take no arguments, so they can only report state kept from an
    ''' earlier call on the same instance.
    ''' </summary>
    Function GetLastRaw() As String
    Function IsConnectedAlive() As String
    ''' <summary>
    ''' Singular finders return IFirefoxWebElement, and the plural FindElementsBy* forms return
    ''' IFirefoxWebElementCollection, one of each for CSS, XPath, link text, partial link text and
    ''' name.
    ''' </summary>
    Function FindElementByCss(selector As String) As IFirefoxWebElement
    Function FindElementByXpath(xpath As String) As IFirefoxWebElement
    Function FindElementByLinkText(linkText As String) As IFirefoxWebElement
    Function FindElementByPartialLinkText(partialLinkText As String) As IFirefoxWebElement
    Function FindElementByName(name As String) As IFirefoxWebElement
    Function FindElementsByCss(selector As String) As IFirefoxWebElementCollection
    Function FindElementsByXpath(xpath As String) As IFirefoxWebElementCollection
    Function FindElementsByLinkText(linkText As String) As IFirefoxWebElementCollection
    Function FindElementsByPartialLinkText(partialLinkText As String) As IFirefoxWebElementCollection
    Function FindElementsByName(name As String) As IFirefoxWebElementCollection
    ''' <summary>
    ''' QF and QueryForm, like QT and QueryTable, carry identical defaults, so edit each pair
    ''' together. The :eq(0) in those defaults is jQuery syntax, not standard CSS.
    ''' </summary>
    Function QF(Optional formSelector As String = "form[id]:eq(0)") As IFirefoxFormQuery
    Function QueryForm(Optional formSelector As String = "form[id]:eq(0)") As IFirefoxFormQuery
    Function QT(Optional tableSelector As String = "table[id][style]:eq(0)") As IFirefoxTableQuery
    Function QueryTable(Optional tableSelector As String = "table[id][style]:eq(0)") As IFirefoxTableQuery
    Function ElementExists(selector As String) As Boolean
    Function GetElementHtml(selector As String) As String
    ''' <summary>
    ''' GoBack and Reload report their outcome as a Boolean, unlike the navigation methods above,
    ''' which return Strings.
    ''' </summary>
    Function GoBack(Optional wait As Boolean = False) As Boolean
    Function Reload(Optional ignoreCache As Boolean = False) As Boolean
    ''' <summary>
    ''' The doubled quotes are VB's escape for a single literal quote, so the selector reads
    ''' iframe[name]:not([style*="display: none;"]).
    ''' </summary>
    Function SwitchToFrame(Optional frameIndexOrSelector As String = "iframe[name]:not([style*=""display: none;""])", Optional name As String = "") As Boolean
    ''' <summary>
    ''' Pairs with SwitchToFrame and takes no arguments, so it needs no record of which frame is
    ''' current.
    ''' </summary>
    Function SwitchToDocument() As Boolean
    Function WaitForElement(baseSelector As String, Optional timeoutSeconds As Single = 10.0F) As Boolean
    ''' <summary>
    ''' With the defaults, 10 seconds at 200 ms intervals gives 50 polls. WaitForElement exposes no
    ''' poll interval.
    ''' </summary>
    Function WaitForCondition(jsCondition As String, Optional timeoutSeconds As Single = 10.0F, Optional pollIntervalMs As Integer = 200) As Boolean

End Interface
End Namespace
