' These are the controller's element-level operations: finding and querying elements, reading and
' changing element state, driving form controls, waiting on page conditions, handling layer
' pop-ups and script dialogs, and paging sub-lists. Most members hand a lambda to SafeInvoke,
' which supplies a SWWebView2Core; the lambda does the real work there, and a default of the
' result type (Nothing, False, "", 0, "{}" or a zeroed array) is passed alongside it. Finders
' return SWWebElementJSWrapper objects, either built directly from the lookup arguments or built
' from a core element's selector through AsJsElement. The Wait* pollers run their loops here with
' Stopwatch and Thread.Sleep, calling the other public members on each pass. HandleDialog stores
' the dialog action in shared fields, and the event handler OnScriptDialogOpening reads those
' fields later.
Imports Microsoft.Web.WebView2.Core

Namespace SWWebView2
	Partial Public Class SWWebView2Controller
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths

		' ==================== Element ====================
		' FindElementByCss, FindElementsByCss, FindElementByName, FindElementByXpath,
		' FindElementByLinkText, FindElementByPartialLinkText,
		' FindTextForInput, FindTextForButton, FindTextForOption, FindTextForCells,
		' QuerySelectorAll, ElementExists, ElementExistsForEle, IsElementVisible, IsElementEnabled, IsElementSelected,
		' GetElementRect, GetElementText, GetElementHtml, GetElementValue, GetElementAttribute,
		' SetElementAttribute, ClickElement, ClickTitleSidebar, ClickTitleTopbar,
		' DoubleClickElement, RightClickElement, HoverElement, SetElementValue,
		' SendKeys, SendKeysClear, GetSelectedText, ActivateElement,
		' SetFileInputFile, SelectOption, CheckCheckbox, UncheckCheckbox,
		' IsCheckboxChecked, SelectRadio, IsRadioSelected, GetSelectOptions,
		' GetSelectValue, GetSelectText, SetSelectByValue, SetSelectByText,
		' SetSelectByIndex, GetSelectedOption, BatchSetValues

		Public Function FindElementByCss(Optional ByVal baseSelector As String = "11", Optional ByVal searchText As String = "", Optional ByVal index As Integer = 0, Optional ByVal R As Integer = 1, Optional ByVal C As Integer = 2, Optional base2 As String = "", Optional ByVal waitS As Single = 0, Optional ByVal mode As Integer = 0, Optional ByVal multi As String = "and或or", Optional ByVal mode_当前列表1基础table10指定行列11指定行名称列110指定行列链接12列表抬头名称13报关查询列表14报关单表体列表15当前列表整表16税费单列表17_当前表单2基础form20文本input21报关查询表单元素24税费表单元素25报关详情表头文本框27商品信息文本框28_侧边栏31顶标签栏32顶标签栏关闭33当前顶标签34侧边栏主模块名35当前顶标签关闭36_layer41layer抬头42内容43按钮44_统一编号51海关编号52提运单号53商品名称54商品编码55规格型号56_公司名称61介质有效期62当前框架63 As String = "") As IJSWebElement Implements ISWWebView2Controller.FindElementByCss
			' 始终返回同一个元素包装器，延迟查询
			Return SafeInvoke(Of IJSWebElement)(Function(coreWrapper As SWWebView2Core) As SWWebElementJSWrapper
													' Only a wrapper is built here, after waiting up to
													' waitS seconds for a match. Unlike the FindElementBy* helpers below,
													' this never returns Nothing for a missing match, so
													' callers must test Exists.
													Return New SWWebElementJSWrapper(Me, baseSelector, searchText, index, R, C, base2, waitS, mode, multi)
												End Function, Nothing, 180000)
		End Function


		''' <summary>
		''' Only the defaults differ from FindElementByCss-style lookups. index defaults to -1 here,
		''' while FindElementByCss defaults it to 0, and the last argument is always passed as "".
		''' The arguments go through FindElementsByCss unchanged.
		''' </summary>
		Public Function FEs(Optional ByVal baseSelector As String = "11", Optional ByVal searchText As String = "", Optional ByVal index As Integer = -1, Optional ByVal R As Integer = 1, Optional ByVal C As Integer = 2, Optional base2 As String = "", Optional ByVal waitS As Single = 0, Optional ByVal mode As Integer = 0, Optional ByVal multi As String = "and或or", Optional ByVal mode_当前列表1基础table10指定行列11指定行名称列110指定行列链接12列表抬头名称13报关查询列表14报关单表体列表15当前列表整表16税费单列表17_当前表单2基础form20文本input21报关查询表单元素24税费表单元素25报关详情表头文本框27商品信息文本框28_侧边栏31顶标签栏32顶标签栏关闭33当前顶标签34侧边栏主模块名35当前顶标签关闭36_layer41layer抬头42内容43按钮44_统一编号51海关编号52提运单号53商品名称54商品编码55规格型号56_公司名称61介质有效期62当前框架63 As String = "") As IJSWebElementCollection Implements ISWWebView2Controller.FEs
			' FEs takes the same SafeInvoke path as FindElementsByCss because it delegates to it,
			' so changing one also changes the other.
			Return FindElementsByCss(baseSelector, searchText, index, R, C, base2, waitS, mode, multi, "")
		End Function

		Public Function FindElementsByCss(Optional ByVal baseSelector As String = "11", Optional ByVal searchText As String = "", Optional ByVal index As Integer = -1, Optional ByVal R As Integer = 1, Optional ByVal C As Integer = 2, Optional base2 As String = "", Optional ByVal waitS As Single = 0, Optional ByVal mode As Integer = 0, Optional ByVal multi As String = "and或or", Optional ByVal mode_当前列表1基础table10指定行列11指定行名称列110指定行列链接12列表抬头名称13报关查询列表14报关单表体列表15当前列表整表16税费单列表17_当前表单2基础form20文本input21报关查询表单元素24税费表单元素25报关详情表头文本框27商品信息文本框28_侧边栏31顶标签栏32顶标签栏关闭33当前顶标签34侧边栏主模块名35当前顶标签关闭36_layer41layer抬头42内容43按钮44_统一编号51海关编号52提运单号53商品名称54商品编码55规格型号56_公司名称61介质有效期62当前框架63 As String = "") As IJSWebElementCollection Implements ISWWebView2Controller.FindElementsByCss
			' As with FindElementByCss, the lambda ignores coreWrapper and builds a collection
			' wrapper from the raw arguments. No matching is done at this point, and the
			' collection is created even when nothing on the page matches.
			Return SafeInvoke(Of IJSWebElementCollection)(Function(coreWrapper As SWWebView2Core) As SWWebElementJSWrapperCollection
													' The argument order (baseSelector, searchText,
													' index, R, C, base2, waitS, mode, multi) matches
													' the SWWebElementJSWrapper constructor used by
													' FindElementByCss. Keep the two in step when a
													' parameter is added.
													Return New SWWebElementJSWrapperCollection(Me, baseSelector, searchText, index, R, C, base2, waitS, mode, multi)
												End Function, Nothing, 180000)
		End Function

		''' <summary>
		''' 核心层元素（ISWWebElement）转为控制器的 IJSWebElement 包装器（按其选择器延迟查询）；无选择器时为 Nothing。
		''' </summary>
		Private Function AsJsElement(ByVal element As ISWWebElement) As IJSWebElement
			' TryCast yields Nothing when the core returns any ISWWebElement implementation other
			' than SWWebElement. That case is then treated exactly like a missing element.
			Dim el = TryCast(element, SWWebElement)
			' Both a foreign element type and a SWWebElement with a null or empty Selector produce
			' Nothing. A found element that carries no selector therefore cannot be wrapped.
			If el Is Nothing OrElse String.IsNullOrEmpty(el.Selector) Then Return Nothing
			' Only Me and the selector string reach the wrapper. The other constructor arguments
			' (searchText, index, R, C and so on) take the wrapper's own defaults, so nothing else
			' from the core element carries over.
			Return New SWWebElementJSWrapper(Me, el.Selector)
		End Function

		Public Function FindElementByName(ByVal baseSelector As String, Optional ByVal searchText As String = "") As IJSWebElement Implements ISWWebView2Controller.FindElementByName
			Return SafeInvoke(Of IJSWebElement)(Function(coreWrapper As SWWebView2Core) As IJSWebElement
													' searchText is accepted to satisfy the interface
													' signature, but only baseSelector is handed to the
													' core lookup.
													Dim element = coreWrapper.FindElementByName(baseSelector)
													' element?.Exists is a nullable Boolean. When
													' element is Nothing, the condition is Nothing,
													' which If treats as False, so a null lookup and a
													' non-existent element both return Nothing. The
													' Find*By helpers that follow use the same pattern.
													Return If(element?.Exists, AsJsElement(element), Nothing)
												End Function, Nothing, 180000)
		End Function

		Public Function FindElementByXpath(ByVal baseSelector As String, Optional ByVal searchText As String = "") As IJSWebElement Implements ISWWebView2Controller.FindElementByXpath
			Return SafeInvoke(Of IJSWebElement)(Function(coreWrapper As SWWebView2Core) As IJSWebElement
													' Same flow as FindElementByName, using the core's
													' XPath lookup. The result is still wrapped by
													' selector string through AsJsElement, not by the
													' XPath.
													Dim element = coreWrapper.FindElementByXpath(baseSelector)
													Return If(element?.Exists, AsJsElement(element), Nothing)
												End Function, Nothing, 180000)
		End Function

		Public Function FindElementByLinkText(ByVal linkText As String) As IJSWebElement Implements ISWWebView2Controller.FindElementByLinkText
			Return SafeInvoke(Of IJSWebElement)(Function(coreWrapper As SWWebView2Core) As IJSWebElement
													' The link text goes to the core as given. Whether
													' the match is exact is decided in SWWebView2Core.
													Dim element = coreWrapper.FindElementByLinkText(linkText)
													Return If(element?.Exists, AsJsElement(element), Nothing)
												End Function, Nothing, 180000)
		End Function


		Public Function FindElementByPartialLinkText(ByVal partialLinkText As String) As IJSWebElement Implements ISWWebView2Controller.FindElementByPartialLinkText
			Return SafeInvoke(Of IJSWebElement)(Function(coreWrapper As SWWebView2Core) As IJSWebElement
													' Differs from FindElementByLinkText only in the
													' core method called. The Exists and AsJsElement
													' handling is identical.
													Dim element = coreWrapper.FindElementByPartialLinkText(partialLinkText)
													Return If(element?.Exists, AsJsElement(element), Nothing)
												End Function, Nothing, 180000)
		End Function


		Public Function FindTextForInput(ByVal labelText As String, Optional ByVal baseSelector As String = "form[id]", Optional ByVal index As Integer = 0, Optional ByVal multi As String = "and或or") As IJSWebElement Implements ISWWebView2Controller.FindTextForInput

			Return SafeInvoke(Of IJSWebElement)(Function(coreWrapper As SWWebView2Core) As IJSWebElement
													' All four arguments are forwarded in order. The
													' default baseSelector "form[id]" limits the search
													' to forms that have an id attribute.
													Dim element = coreWrapper.FindTextForInput(labelText, baseSelector, index, multi)
													Return If(element?.Exists, AsJsElement(element), Nothing)
												End Function, Nothing, 180000)
		End Function


		Public Function FindTextForButton(Optional ByVal searchText As String = "查询", Optional ByVal baseSelector As String = "body button", Optional ByVal index As Integer = -1, Optional ByVal multi As String = "and或or") As IJSWebElement Implements ISWWebView2Controller.FindTextForButton
			Return SafeInvoke(Of IJSWebElement)(Function(coreWrapper As SWWebView2Core) As IJSWebElement
													' index defaults to -1 here, while FindTextForInput
													' uses 0. That value goes straight to the core,
													' which decides what -1 selects.
													Dim element = coreWrapper.FindTextForButton(searchText, baseSelector, index, multi)
													Return If(element?.Exists, AsJsElement(element), Nothing)
												End Function, Nothing, 180000)
		End Function

		Public Function FindTextForOption(Optional ByVal optionText As String = "月", Optional ByVal baseSelector As String = "form[id]", Optional ByVal index As Integer = -1, Optional ByVal labelTag As String = "i") As IJSWebElement Implements ISWWebView2Controller.FindTextForOption
			Return SafeInvoke(Of IJSWebElement)(Function(coreWrapper As SWWebView2Core) As IJSWebElement
													' The empty third argument leaves that core
													' parameter at its own default. Only optionText,
													' baseSelector and labelTag are forwarded.
													Dim element = coreWrapper.FindTextForOption(optionText, baseSelector, , labelTag)
													Return If(element?.Exists, AsJsElement(element), Nothing)
												End Function, Nothing, 180000)
		End Function


		Public Function FindTextForCells(Optional ByVal searchText As String = "", Optional ByVal R As Integer = -1, Optional ByVal C As Integer = -1, Optional ByVal index As Integer = -1, Optional ByVal baseSelector As String = "table[id][style]", Optional ByVal multi As String = "and或or") As IJSWebElementCollection Implements ISWWebView2Controller.FindTextForCells
			Return SafeInvoke(Of IJSWebElementCollection)(Function(coreWrapper As SWWebView2Core) As IJSWebElementCollection
													' The core already returns an
													' IJSWebElementCollection, so no AsJsElement
													' wrapping happens here. R and C default to -1,
													' unlike FindElementByCss, where they default to 1
													' and 2.
													Return coreWrapper.FindTextForCells(searchText, R, C, index, baseSelector, multi)
												End Function, Nothing, 180000)
		End Function

		''' <summary>
		''' 通过CSS选择器查询所有匹配的元素
		''' </summary>
		''' <param name="selector">CSS选择器表达式</param>
		''' <returns>包含所有匹配元素的ListCOM集合，如果未找到任何元素则返回空集合</returns>
		''' <remarks>
		''' 此方法直接使用原生选择器，不进行3x规范化处理。返回值是一个ListCOM集合，
		''' 包含所有匹配元素的详细信息，包括标签名、文本内容、属性等。
		''' </remarks>
		Public Function QuerySelectorAll(ByVal selector As String) As ListCOM.ListCOM Implements ISWWebView2Controller.QuerySelectorAll
			' The list is created before the Try block, so every path out of this method,
			' including an exception, returns a non-null ListCOM.
			Dim result As New ListCOM.ListCOM()

			Try
				' The core result is typed as Object and is not inspected here; AddRange receives
				' it as-is.
				Dim coreWrapper = SafeInvoke(Of Object)(Function(core As SWWebView2Core) core.QuerySelectorAll(selector), Nothing, 180000)

				' A Nothing result from the core skips AddRange and leaves the list empty, exactly
				' as an exception does.
				If coreWrapper IsNot Nothing Then
					' Each call builds a fresh ListCOM, so the same selector queried twice gives
					' two independent lists.
					result.AddRange(coreWrapper, False, False, False, 0, "")
				End If
			Catch
				' 发生异常时返回空集合
			End Try

			' Callers can always test Count on the result. They never need to check for Nothing.
			Return result
		End Function

		''' <summary>
		''' 检查指定选择器的元素是否存在
		''' </summary>
		''' <param name="selector">CSS选择器表达式</param>
		''' <returns>如果元素存在返回True，否则返回False</returns>
		''' <remarks>
		''' 此方法会自动进行3x规范13数字转换：当selector不含类(.)选择器且 1 ≤ 首字符数字 ≤ 3 时，
		''' 将首字符"数字"规范化为"数字-1"，适配 querySelectorAll 下标从 0 开始的约定。
		''' </remarks>
		Public Function ElementExists(ByVal selector As String) As Boolean Implements ISWWebView2Controller.ElementExists
			' WaitForElementVisible and WaitForElementHidden call this on every poll, together
			' with IsElementVisible, so its cost is paid twice per loop pass.
			Return SafeInvoke(Of Boolean)(Function(coreWrapper As SWWebView2Core) coreWrapper.ElementExists(selector), False, 180000)
		End Function

		''' <summary>
		''' 检查指定选择器的元素是否存在，并且作为参数传入FindElementByCss参数，然后给ElementExists第二个参数
		''' </summary>
		''' <param name="selector">CSS选择器表达式</param>
		''' <param name="元素同步赋给变量LastFoundElement">元素变量，用于存储找到的第一个元素的信息</param>
		''' <returns>如果元素存在返回True，否则返回False</returns>
		Public Function ElementExistsForEle(ByVal selector As String, Optional ByVal 元素同步赋给变量LastFoundElement As String = "") As Boolean Implements ISWWebView2Controller.ElementExistsForEle
			' The second argument is passed through by name to the core's ElementExistsForEle.
			' This controller does not store or read anything with it.
			Return SafeInvoke(Of Boolean)(Function(coreWrapper) coreWrapper.ElementExistsForEle(selector, 元素同步赋给变量LastFoundElement), False, 180000)
		End Function

		''' <summary>
		''' 检查指定选择器的元素是否可见
		''' </summary>
		''' <param name="selector">CSS选择器表达式</param>
		''' <returns>如果元素存在且可见返回True，否则返回False</returns>
		''' <remarks>此方法会自动进行3x规范化转换。元素必须同时满足存在和可见的条件才会返回True。</remarks>
		Public Function IsElementVisible(ByVal selector As String) As Boolean Implements ISWWebView2Controller.IsElementVisible
			' In WaitForElementVisible this runs only after ElementExists has returned True,
			' because of AndAlso. In WaitForElementHidden it runs only after ElementExists has
			' returned True, because of OrElse.
			Return SafeInvoke(Of Boolean)(Function(coreWrapper As SWWebView2Core) coreWrapper.IsElementVisible(selector), False, 180000)
		End Function

		''' <summary>
		''' 检查指定选择器的元素是否启用
		''' </summary>
		''' <param name="selector">CSS选择器表达式</param>
		''' <returns>如果元素存在且启用返回True，否则返回False</returns>
		''' <remarks>
		''' 此方法会自动进行3x规范化转换。元素必须同时满足存在和启用（disabled=false）、且未设置只写特性的条件才会返回True。
		''' 若元素无disabled或readonly属性，则视为启用。
		''' </remarks>
		Public Function IsElementEnabled(ByVal selector As String) As Boolean Implements ISWWebView2Controller.IsElementEnabled
			' A pure pass-through. The enabled test is carried out entirely inside
			' SWWebView2Core.IsElementEnabled.
			Return SafeInvoke(Of Boolean)(Function(coreWrapper As SWWebView2Core) coreWrapper.IsElementEnabled(selector), False, 180000)
		End Function

		''' <summary>
		''' 检查指定选择器的元素是否被选中
		''' </summary>
		''' <param name="selector">CSS选择器表达式</param>
		''' <returns>如果元素存在且被选中返回True，否则返回False</returns>
		''' <remarks>此方法会自动进行3x规范化转换。主要用于检查复选框、单选按钮、下拉选项等表单元素的选中状态。</remarks>
		Public Function IsElementSelected(ByVal selector As String) As Boolean Implements ISWWebView2Controller.IsElementSelected
			' IsCheckboxChecked delegates here, so that method gives the same answer as this one
			' for any element, not only checkboxes.
			Return SafeInvoke(Of Boolean)(Function(coreWrapper As SWWebView2Core) coreWrapper.IsElementSelected(selector), False, 180000)
		End Function

		''' <summary>
		''' 获取指定元素的位置和尺寸信息
		''' </summary>
		''' <param name="selector">CSS选择器表达式</param>
		''' <returns>包含元素位置和尺寸信息的DictionaryCOM，包含x、y、width、height属性；如果失败返回空DictionaryCOM</returns>
		''' <remarks>此方法会自动进行3x规范化转换。返回的DictionaryCOM包含"x"、"y"、"width"、"height"四个字符串键，表示元素的左上角位置和宽高（以像素为单位）。</remarks>
		Public Function GetElementRect(ByVal selector As String) As DictionaryCOM.DictionaryCOM Implements ISWWebView2Controller.GetElementRect
			' The default handed to SafeInvoke is Nothing, not an empty DictionaryCOM. Callers
			' should therefore be ready for Nothing as well as for missing keys.
			Return SafeInvoke(Of DictionaryCOM.DictionaryCOM)(Function(coreWrapper As SWWebView2Core) coreWrapper.GetElementRect(selector), Nothing, 180000)

		End Function

		''' <summary>
		''' 获取指定元素的文本内容
		''' </summary>
		''' <param name="selector">CSS选择器表达式</param>
		''' <returns>元素的文本内容，如果失败则返回空字符串</returns>
		''' <remarks>
		''' 此方法会自动进行3x规范化转换。返回元素的textContent属性值，
		''' 包含元素内部所有文本内容（包括子元素的文本），不包括HTML标签。
		''' 如果元素不存在或获取失败，返回空字符串。
		''' </remarks>
		Public Function GetElementText(ByVal selector As String) As String Implements ISWWebView2Controller.GetElementText
			' WaitForTextChange calls this once to record the starting text and then again on
			' every poll. Whatever text the core reports, including "", is what the change
			' comparison uses.
			Return SafeInvoke(Of String)(Function(coreWrapper As SWWebView2Core) coreWrapper.GetElementText(selector), "", 180000)
		End Function

		''' <summary>
		''' 获取指定元素的HTML内容
		''' </summary>
		''' <param name="selector">CSS选择器表达式</param>
		''' <returns>元素的HTML内容，如果失败则返回空字符串</returns>
		''' <remarks>
		''' 此方法会自动进行3x规范化转换。返回元素的innerHTML属性值，
		''' 包含元素内部所有HTML标记和内容。如果元素不存在或获取失败，返回空字符串。
		''' </remarks>
		Public Function GetElementHtml(ByVal selector As String) As String Implements ISWWebView2Controller.GetElementHtml
			' A pure forward. The default "" matches the string result type, so an empty element
			' and a missing one can look the same to callers.
			Return SafeInvoke(Of String)(Function(coreWrapper As SWWebView2Core) coreWrapper.GetElementHtml(selector), "", 180000)
		End Function

		''' <summary>
		''' 获取指定元素的value属性值
		''' </summary>
		''' <param name="selector">CSS选择器表达式</param>
		''' <returns>元素的value属性值，如果失败则返回空字符串</returns>
		''' <remarks>
		''' 此方法会自动进行3x规范化转换。主要用于获取表单元素（如input、textarea、select等）
		''' 的value属性值。如果元素不存在、没有value属性或获取失败，返回空字符串。
		''' </remarks>
		Public Function GetElementValue(ByVal selector As String) As String Implements ISWWebView2Controller.GetElementValue
			' Like GetElementText and GetElementHtml, this passes "" as the SafeInvoke default.
			Return SafeInvoke(Of String)(Function(coreWrapper As SWWebView2Core) coreWrapper.GetElementValue(selector), "", 180000)
		End Function

		''' <summary>
		''' 获取指定元素的属性值
		''' </summary>
		''' <param name="selector">CSS选择器表达式</param>
		''' <param name="attributeName">属性名称</param>
		''' <returns>属性值，如果属性不存在或获取失败则返回空字符串</returns>
		''' <remarks>
		''' 此方法会自动进行3x规范化转换。可用于获取任何HTML属性的值，
		''' 包括class、id、href、src等。如果属性不存在或获取失败，返回空字符串。
		''' </remarks>
		Public Function GetElementAttribute(ByVal selector As String, ByVal attributeName As String) As String Implements ISWWebView2Controller.GetElementAttribute
			' attributeName is forwarded without checks. An empty or null name goes to the core as
			' is.
			Return SafeInvoke(Of String)(Function(coreWrapper As SWWebView2Core) coreWrapper.GetElementAttribute(selector, attributeName), "", 180000)
		End Function

		''' <summary>
		''' 设置指定元素的属性值
		''' </summary>
		''' <param name="selector">CSS选择器表达式</param>
		''' <param name="attributeName">属性名称</param>
		''' <param name="Value">要设置的属性值</param>
		''' <returns>设置成功返回True，失败返回False</returns>
		''' <remarks>
		''' 此方法会自动进行3x规范化转换。可用于设置任何HTML属性的值，
		''' 包括class、id、href、src等。如果元素不存在或设置失败，返回False。
		''' </remarks>
		Public Function SetElementAttribute(ByVal selector As String, ByVal attributeName As String, ByVal value As String) As Boolean Implements ISWWebView2Controller.SetElementAttribute
			' Both attributeName and value are passed to the core verbatim. Any escaping for the
			' page script is left to SWWebView2Core.
			Return SafeInvoke(Of Boolean)(Function(coreWrapper As SWWebView2Core) coreWrapper.SetElementAttribute(selector, attributeName, value), False, 180000)
		End Function

		''' <summary>
		''' 点击指定元素
		''' </summary>
		''' <param name="selector">CSS选择器表达式</param>
		''' <returns>返回IJSWebElement元素包装器实例，用于兼容axNavigate4</returns>
		''' <remarks>
		''' 此方法会自动进行3x规范化转换。通过JavaScript直接点击元素，
		''' 触发元素的click事件。如果元素被遮挡或不可点击，可能会影响点击效果。
		''' 返回的IJSWebElement对象可以用于后续操作。
		''' </remarks>
		Public Function ClickElement(ByVal selector As String, Optional ByVal wait As Boolean = False) As IJSWebElement Implements ISWWebView2Controller.ClickElement
			' The core's returned element goes through AsJsElement. The caller gets Nothing when
			' the core returns an element that is not a SWWebElement or has no selector, even if
			' the click itself ran.
			Return SafeInvoke(Of IJSWebElement)(Function(coreWrapper As SWWebView2Core) AsJsElement(coreWrapper.ClickElement(selector, wait)), Nothing, 180000)
		End Function

		''' <summary>
		''' 点击标题侧边栏
		''' </summary>
		''' <param name="title">标题文本</param>
		''' <returns>返回IJSWebElement元素包装器实例，用于兼容axNavigate4</returns>
		''' <remarks>此方法兼容axNavigate4的ClickTitleSidebar方法，用于点击侧边栏中指定标题的元素。</remarks>
		Public Function ClickTitleSidebar(Optional ByVal title As String = "报关数据查询") As IJSWebElement Implements ISWWebView2Controller.ClickTitleSidebar
			' The Try covers both the lookup and the click, so an exception from either one ends
			' in Nothing instead of reaching the caller.
			Try
				' The code "31" goes in as baseSelector, with the title as searchText.
				' ClickTitleTopbar differs only in using "32", and the parameter name of
				' FindElementByCss lists both codes.
				Dim element = FindElementByCss(baseSelector:="31", searchText:=title)
				' FindElementByCss always builds a wrapper, so the Exists test is the real check
				' for whether a sidebar entry carrying this title is present.
				If element Is Nothing OrElse Not element.Exists Then
					Return Nothing
				End If
				' The caller receives whatever Click(True) returns, not the element that was
				' found.
				Return element.Click(True)
			Catch ex As Exception
				' 点击失败时返回空元素
				Return Nothing
			End Try
		End Function

		''' <summary>
		''' 点击顶部标签栏中的标题元素
		''' </summary>
		''' <param name="title">要查找的标题文本</param>
		''' <returns>点击成功返回元素包装器，失败返回 Nothing</returns>
		''' <remarks>在顶部标签栏（导航标签）中查找包含指定文本的 menuTab 元素并点击</remarks>
		Public Function ClickTitleTopbar(Optional ByVal title As String = "报关数据查询") As IJSWebElement Implements ISWWebView2Controller.ClickTitleTopbar
			Try
				' Same steps as ClickTitleSidebar: look up code "32" with the title, test Exists,
				' then return Click(True). Any exception ends in Nothing.
				Dim element = FindElementByCss(baseSelector:="32", searchText:=title)
				If element Is Nothing OrElse Not element.Exists Then
					Return Nothing
				End If
				Return element.Click(True)
			Catch ex As Exception
				' 点击失败时返回空元素
				Return Nothing
			End Try
		End Function

		''' <summary>
		''' 双击指定元素
		''' </summary>
		''' <param name="selector">CSS选择器表达式</param>
		''' <returns>双击成功返回True，失败返回False</returns>
		''' <remarks>
		''' 此方法会自动进行3x规范化转换。通过JavaScript触发元素的dblclick事件，
		''' 常用于文本编辑、表格单元格编辑等需要双击激活的场景。
		''' </remarks>
		Public Function DoubleClickElement(ByVal selector As String) As Boolean Implements ISWWebView2Controller.DoubleClickElement
			' Unlike ClickElement, this returns a Boolean and builds no element wrapper.
			Return SafeInvoke(Of Boolean)(Function(coreWrapper As SWWebView2Core) coreWrapper.DoubleClickElement(selector), False, 180000)
		End Function

		''' <summary>
		''' 右键点击指定元素
		''' </summary>
		''' <param name="selector">CSS选择器表达式</param>
		''' <returns>右键点击成功返回True，失败返回False</returns>
		''' <remarks>
		''' 此方法会自动进行3x规范化转换。通过JavaScript触发元素的contextmenu事件，
		''' 用于打开上下文菜单或自定义右键菜单功能。
		''' </remarks>
		Public Function RightClickElement(ByVal selector As String) As Boolean Implements ISWWebView2Controller.RightClickElement
			' Same shape as DoubleClickElement. The event dispatch happens inside
			' SWWebView2Core.RightClickElement.
			Return SafeInvoke(Of Boolean)(Function(coreWrapper As SWWebView2Core) coreWrapper.RightClickElement(selector), False, 180000)
		End Function

		''' <summary>
		''' 将鼠标悬停在指定元素上
		''' </summary>
		''' <param name="selector">CSS选择器表达式</param>
		''' <returns>悬停成功返回True，失败返回False</returns>
		''' <remarks>
		''' 此方法会自动进行3x规范化转换。通过JavaScript触发元素的mouseover和mouseenter事件，
		''' 模拟鼠标悬停效果，可用于显示工具提示、下拉菜单、悬停状态切换等。
		''' </remarks>
		Public Function HoverElement(ByVal selector As String) As Boolean Implements ISWWebView2Controller.HoverElement
			' The default False passed to SafeInvoke matches the Boolean result type used by the
			' other single-action methods in this group.
			Return SafeInvoke(Of Boolean)(Function(coreWrapper As SWWebView2Core) coreWrapper.HoverElement(selector), False, 180000)
		End Function

		''' <summary>
		''' 设置指定元素的值。不输入可传0
		''' </summary>
		''' <param name="selector">CSS选择器表达式</param>
		''' <param name="value">要设置的值（string或数值）；数值时行为：1-4 为输入框内容选择；0 为去掉第一字符之前（韩文输入法后有乱码一个字符）</param>
		''' <returns>返回IJSWebElement元素包装器实例</returns>
		''' <remarks>
		''' 此方法兼容axNavigate4的ElementSetValue方法，会自动进行3x规范化转换。
		''' 根据元素类型自动选择合适的设置方式：对于input/textarea等输入元素，
		''' 使用activateElementForSendKeys方式设置；对于其他元素，直接设置value属性。
		''' </remarks>
		Public Function SetElementValue(ByVal selector As String, ByVal value As String, Optional ByVal IsSendkeys As Boolean = False) As IJSWebElement Implements ISWWebView2Controller.SetElementValue
			' IsSendkeys goes to the core unchanged. The returned element passes through
			' AsJsElement, so a result without a selector becomes Nothing.
			Return SafeInvoke(Of IJSWebElement)(Function(coreWrapper As SWWebView2Core) AsJsElement(coreWrapper.SetElementValue(selector, value, IsSendkeys)), Nothing, 180000)
		End Function

		''' <summary>
		''' 向指定元素发送键盘输入文本
		''' </summary>
		''' <param name="selector">CSS选择器表达式</param>
		''' <param name="text">要发送的文本内容</param>
		''' <param name="delayMs">延迟参数（毫秒），默认5毫秒</param>
		''' <param name="wait">等待相关焦点元素可见，直至可见再发送</param>
		''' <returns>返回IJSWebElement元素包装器实例</returns>
		''' <remarks>
		''' 此方法兼容axNavigate4的SendKeys方法，会自动进行3x规范化转换。
		''' 在发送文本前会先激活元素，然后逐字符发送文本，每次发送后等待指定延迟，
		''' 最后触发change事件。如果元素不存在，返回Nothing。
		''' </remarks>
		Public Function SendKeys(Optional ByVal selector As String = "当前", Optional ByVal text As String = "", Optional ByVal delayMs As Integer = 5, Optional ByVal wait As Boolean = False) As IJSWebElement Implements ISWWebView2Controller.SendKeys
			' 如果selector为空或为“当前”，返回焦点元素
			Dim element As IJSWebElement
			' Both the literal 当前 and an empty or null selector mean "the focused element". Any
			' other value is treated as a selector.
			If selector = "当前" OrElse String.IsNullOrEmpty(selector) Then
				' FocusedElementWrapper is passed by AddressOf and receives the SWWebView2Core
				' from SafeInvoke, the same way the lambdas elsewhere do.
				element = SafeInvoke(Of IJSWebElement)(AddressOf FocusedElementWrapper, Nothing, 180000)
			Else
				' 否则查找指定选择器的元素
				element = FindElementByCss(NormalizeSelector(selector))
			End If
			' This test catches Nothing from the focus path's SafeInvoke. A wrapper from
			' FindElementByCss is never Nothing and goes on to SendKeys even when no element
			' matches.
			If element Is Nothing Then Return Nothing
			' text, delayMs and wait are passed through in that order, and the fourth argument is
			' fixed at True for every call made here.
			Return element.SendKeys(text, delayMs, wait, True)
		End Function

		''' <summary>
		''' 清除指定元素的文本内容
		''' </summary>
		''' <param name="selector">CSS选择器表达式，空值则查找上一个焦点元素</param>
		''' <param name="wait">等待相关焦点元素可见，直至可见再发送</param>
		''' <returns>返回IJSWebElement元素包装器实例</returns>
		''' <remarks>
		''' 此方法兼容axNavigate4的SendKeysClear方法，会自动进行3x规范化转换。
		''' 通过采用键盘事件模拟的方式清除元素的所有文本内容，而不是直接修改value属性。
		''' </remarks>
		Public Function SendKeysClear(Optional ByVal selector As String = "", Optional ByVal wait As Boolean = False) As IJSWebElement Implements ISWWebView2Controller.SendKeysClear
			' 如果selector为空，返回焦点元素
			Dim element As IJSWebElement
			' Unlike SendKeys, 当前 has no special meaning here. Only an empty or null selector
			' falls back to the focused element.
			If String.IsNullOrEmpty(selector) Then
				element = SafeInvoke(Of IJSWebElement)(AddressOf FocusedElementWrapper, Nothing, 180000)
			Else
				' 否则查找指定选择器的元素
				element = FindElementByCss(NormalizeSelector(selector))
			End If
			If element Is Nothing Then Return Nothing
			' Only wait is forwarded. Clearing happens on the wrapper, so it depends on the
			' wrapper resolving its selector.
			Return element.SendKeysClear(wait)
		End Function

		''' <summary>
		''' SendKeys 与 SendKeysClear 共用：返回当前焦点元素的包装器
		''' </summary>
		Private Function FocusedElementWrapper(coreWrapper As SWWebView2Core) As IJSWebElement
			' 获取当前获得焦点的元素
			Dim js As String = "(function(){ var el=document.activeElement; if(!el||el===document.body) return ''; if(el.id) return '#'+el.id; var t=el.tagName.toLowerCase(); return t+'|'+Array.prototype.indexOf.call(document.querySelectorAll(t),el); })()"
			' The script reports the focus as "#id" when the element has an id. Otherwise it
			' reports "tag|n", where n is the element's position among all elements of that tag.
			' It reports "" when nothing or only body has focus.
			Dim identifier As String = coreWrapper.ExecuteJS(js)
			' With "" turned into "body", the split that follows always has a value to work on.
			' Example: a focused textarea without an id that is the third textarea on the page
			' gives "textarea|2", so bar is 8 and the wrapper gets selector "textarea" with index
			' 2. "#user" and "body" contain no split, so each gets index 0. The "#" test comes
			' first so that an id containing "|" is never split.
			If String.IsNullOrEmpty(identifier) Then identifier = "body"
			' An element without an id comes back as "tag|n", the n-th element of that tag.
			Dim bar As Integer = If(identifier.StartsWith("#"), -1, identifier.LastIndexOf("|"c))
			' 返回虚拟元素包装器，selector设为获取到的标识符
			Return New SWWebElementJSWrapper(Me, If(bar < 0, identifier, identifier.Substring(0, bar)), If(bar < 0, 0, CInt(identifier.Substring(bar + 1))))
		End Function

		''' <summary>
		''' The single string argument is passed to the core unchanged. Its name describes what the
		''' core can read.
		''' </summary>
		Public Function GetSelectedText(Optional ByVal 基本只能获取焦点元素的选择文本 As String = "") As String Implements ISWWebView2Controller.GetSelectedText
			Return SafeInvoke(Of String)(Function(coreWrapper As SWWebView2Core) coreWrapper.GetSelectedText(基本只能获取焦点元素的选择文本), "", 180000)
		End Function

		''' <summary>
		''' 激活指定元素
		''' </summary>
		''' <param name="基本只能获取焦点元素">CSS选择器表达式，为空时激活当前焦点元素</param>
		''' <returns>返回IJSWebElement元素包装器实例</returns>
		''' <remarks>
		''' 此方法会自动进行3x规范化转换。通过JavaScript激活元素，
		''' 通常是点击元素来获得焦点。当传入空字符串时，激活当前焦点元素。
		''' 如果元素不存在，返回一个不存在的虚拟元素包装器。
		''' </remarks>
		Public Function ActivateElement(Optional ByVal 基本只能获取焦点元素 As String = "") As IJSWebElement Implements ISWWebView2Controller.ActivateElement
			' The core already returns an IJSWebElement here, so no AsJsElement conversion is
			' applied, unlike ClickElement and SetElementValue.
			Return SafeInvoke(Of IJSWebElement)(Function(coreWrapper As SWWebView2Core) coreWrapper.ActivateElement(基本只能获取焦点元素), Nothing, 180000)
		End Function


		''' <summary>
		''' 为文件输入元素设置文件路径
		''' </summary>
		''' <param name="selector">CSS选择器表达式</param>
		''' <param name="filePath">文件完整路径（支持多文件，用英文分号分隔）</param>
		''' <param name="postDelayMs">设置文件后等待毫秒数，默认100毫秒</param>
		''' <returns>设置成功返回True，失败返回False</returns>
		''' <remarks>
		''' 此方法会自动进行3x规范化转换，并通过CDP协议模拟文件选择过程。
		''' 元素必须是文件输入元素（input[type="file"]）才能设置文件路径。
		''' 支持多文件选择（如果input元素有multiple属性），文件路径用英文分号分隔。
		''' </remarks>
		Public Function SetFileInputFile(ByVal selector As String, ByVal filePath As String, Optional ByVal postDelayMs As Integer = 100) As Boolean Implements ISWWebView2Controller.SetFileInputFile
			' filePath, which may hold several paths joined by semicolons, and postDelayMs are
			' forwarded untouched. Splitting and waiting happen in the core.
			Return SafeInvoke(Of Boolean)(Function(coreWrapper As SWWebView2Core) coreWrapper.SetFileInputFile(selector, filePath, postDelayMs), False, 180000)
		End Function

		''' <summary>
		''' 选择下拉选项
		''' </summary>
		''' <param name="selector">CSS选择器表达式</param>
		''' <param name="value">要选择的值（可以是选项的value或文本）</param>
		''' <param name="selectBy">选择方式："value"通过value属性值选择，"text"通过显示文本选择</param>
		''' <returns>选择成功返回True，失败返回False</returns>
		''' <remarks>
		''' 此方法会自动进行3x规范化转换。根据selectBy参数选择不同的匹配方式，
		''' 选中指定选项后会自动触发change事件。如果元素不存在、不是select元素
		''' 或指定的选项不存在，返回False。
		''' </remarks>
		Public Function SelectOption(ByVal selector As String, ByVal value As String, Optional ByVal selectBy As String = "value") As Boolean Implements ISWWebView2Controller.SelectOption
			' SetSelectByValue, SetSelectByText and SetSelectByIndex all call this with selectBy
			' set to "value", "text" and "index" respectively. A selectBy value added in the core
			' would need a matching wrapper here.
			Return SafeInvoke(Of Boolean)(Function(coreWrapper As SWWebView2Core) coreWrapper.SelectOption(selector, value, selectBy), False, 180000)
		End Function

		''' <summary>
		''' 勾选复选框
		''' </summary>
		''' <param name="selector">CSS选择器表达式</param>
		''' <returns>勾选成功返回True，失败返回False</returns>
		''' <remarks>
		''' 此方法会自动进行3x规范化转换。将复选框设置为选中状态，
		''' 并触发change事件。如果元素不存在或不是复选框，返回False。
		''' </remarks>
		Public Function CheckCheckbox(ByVal selector As String) As Boolean Implements ISWWebView2Controller.CheckCheckbox
			' Pairs with UncheckCheckbox. Both forward only the selector, and the checked state to
			' set is decided by which core method is called.
			Return SafeInvoke(Of Boolean)(Function(coreWrapper As SWWebView2Core) coreWrapper.CheckCheckbox(selector), False, 180000)
		End Function

		''' <summary>
		''' 取消勾选复选框
		''' </summary>
		''' <param name="selector">CSS选择器表达式</param>
		''' <returns>取消勾选成功返回True，失败返回False</returns>
		''' <remarks>
		''' 此方法会自动进行3x规范化转换。将复选框设置为未选中状态，
		''' 并触发change事件。如果元素不存在或不是复选框，返回False。
		''' </remarks>
		Public Function UncheckCheckbox(ByVal selector As String) As Boolean Implements ISWWebView2Controller.UncheckCheckbox
			' The mirror of CheckCheckbox, using the same SafeInvoke default of False.
			Return SafeInvoke(Of Boolean)(Function(coreWrapper As SWWebView2Core) coreWrapper.UncheckCheckbox(selector), False, 180000)
		End Function

		''' <summary>
		''' 检查复选框是否被选中
		''' </summary>
		''' <param name="selector">CSS选择器表达式</param>
		''' <returns>已选中返回True，未选中返回False</returns>
		''' <remarks>
		''' 此方法会自动进行3x规范化转换。检查复选框的checked属性值，
		''' 如果元素不存在或不是复选框，返回False。
		''' </remarks>
		Public Function IsCheckboxChecked(ByVal selector As String) As Boolean Implements ISWWebView2Controller.IsCheckboxChecked
			' This goes through IsElementSelected, not a checkbox-specific core call, so it
			' returns the same Boolean that method gives for the selector.
			Return IsElementSelected(selector)
		End Function

		''' <summary>
		''' 选择单选按钮
		''' </summary>
		''' <param name="selector">CSS选择器表达式（通常匹配一组单选按钮，如input[name="gender"]）</param>
		''' <param name="value">要选择的单选按钮的value值</param>
		''' <returns>选择成功返回True，失败返回False</returns>
		''' <remarks>
		''' 此方法会自动进行3x规范化转换。在一组单选按钮中，根据value属性值选择指定的按钮，
		''' 并触发其change事件。如果未找到匹配的单选按钮，返回False。
		''' </remarks>
		Public Function SelectRadio(ByVal selector As String, ByVal value As String) As Boolean Implements ISWWebView2Controller.SelectRadio
			' The value picks one radio button out of the group the selector matches. The matching
			' is done in the core.
			Return SafeInvoke(Of Boolean)(Function(coreWrapper As SWWebView2Core) coreWrapper.SelectRadio(selector, value), False, 180000)
		End Function

		''' <summary>
		''' 检查单选按钮是否被选中
		''' </summary>
		''' <param name="selector">CSS选择器表达式</param>
		''' <returns>已选中返回True，未选中返回False</returns>
		''' <remarks>
		''' 此方法会自动进行3x规范化转换。检查单选按钮的checked属性值，
		''' 如果元素不存在或不是单选按钮，返回False。
		''' </remarks>
		Public Function IsRadioSelected(ByVal selector As String) As Boolean Implements ISWWebView2Controller.IsRadioSelected
			' Unlike IsCheckboxChecked, this calls its own core method and does not delegate to
			' IsElementSelected.
			Return SafeInvoke(Of Boolean)(Function(coreWrapper As SWWebView2Core) coreWrapper.IsRadioSelected(selector), False, 180000)
		End Function

		''' <summary>
		''' 获取下拉选择的所有选项
		''' </summary>
		''' <param name="selector">CSS选择器表达式</param>
		''' <returns>包含所有选项信息的ListCOM集合，每个选项包含value和text键；如果失败返回空集合</returns>
		''' <remarks>
		''' 此方法会自动进行3x规范化转换。返回的ListCOM中每个元素是一个DictionaryCOM，
		''' 包含"value"和"text"两个键，分别表示选项的值和显示文本。
		''' 如果元素不存在或不是select元素，返回空集合。
		''' </remarks>
		Public Function GetSelectOptions(ByVal selector As String) As ListCOM.ListCOM Implements ISWWebView2Controller.GetSelectOptions
			' Nothing, not an empty ListCOM, is the default handed to SafeInvoke. This differs
			' from QuerySelectorAll, which always returns a list.
			Return SafeInvoke(Of ListCOM.ListCOM)(Function(coreWrapper As SWWebView2Core) coreWrapper.GetSelectOptions(selector), Nothing, 180000)
		End Function

		''' <summary>
		''' 获取下拉选择的当前选中值
		''' </summary>
		''' <param name="selector">CSS选择器表达式</param>
		''' <returns>当前选中选项的value值，如果失败则返回空字符串</returns>
		''' <remarks>
		''' 此方法会自动进行3x规范化转换。返回当前选中选项的value属性值，
		''' 如果元素不存在、不是select元素或没有选中项，返回空字符串。
		''' </remarks>
		Public Function GetSelectValue(ByVal selector As String) As String Implements ISWWebView2Controller.GetSelectValue
			' Reads the selected value through the core's GetSelectValue. GetSelectedOption uses a
			' separate core method.
			Return SafeInvoke(Of String)(Function(coreWrapper As SWWebView2Core) coreWrapper.GetSelectValue(selector), "", 180000)
		End Function

		''' <summary>
		''' 获取下拉选择的当前选中文本
		''' </summary>
		''' <param name="selector">CSS选择器表达式</param>
		''' <returns>当前选中选项的显示文本，如果失败则返回空字符串</returns>
		''' <remarks>
		''' 此方法会自动进行3x规范化转换。返回当前选中选项的文本内容（textContent），
		''' 如果元素不存在、不是select元素或没有选中项，返回空字符串。
		''' </remarks>
		Public Function GetSelectText(ByVal selector As String) As String Implements ISWWebView2Controller.GetSelectText
			' The text counterpart of GetSelectValue, with the same "" default.
			Return SafeInvoke(Of String)(Function(coreWrapper As SWWebView2Core) coreWrapper.GetSelectText(selector), "", 180000)
		End Function

		''' <summary>
		''' 按值选择下拉选项
		''' </summary>
		''' <param name="selector">CSS选择器表达式</param>
		''' <param name="value">要选择的选项的value属性值</param>
		''' <returns>选择成功返回True，失败返回False</returns>
		''' <remarks>
		''' 此方法是对SelectOption(selector, value, "value")的封装，
		''' 根据选项的value属性值选择指定的选项。
		''' </remarks>
		Public Function SetSelectByValue(ByVal selector As String, ByVal value As String) As Boolean Implements ISWWebView2Controller.SetSelectByValue
			' Fixes selectBy to "value", the same as SelectOption's own default.
			Return SelectOption(selector, value, "value")
		End Function

		''' <summary>
		''' 按文本选择下拉选项
		''' </summary>
		''' <param name="selector">CSS选择器表达式</param>
		''' <param name="text">要选择的选项的显示文本</param>
		''' <returns>选择成功返回True，失败返回False</returns>
		''' <remarks>
		''' 此方法是对SelectOption(selector, text, "text")的封装，
		''' 根据选项的显示文本选择指定的选项。
		''' </remarks>
		Public Function SetSelectByText(ByVal selector As String, ByVal text As String) As Boolean Implements ISWWebView2Controller.SetSelectByText
			' Fixes selectBy to "text", so the option is matched by its displayed text instead of
			' its value attribute.
			Return SelectOption(selector, text, "text")
		End Function

		''' <summary>
		''' 按索引选择下拉选项
		''' </summary>
		''' <param name="selector">CSS选择器表达式</param>
		''' <param name="index">要选择的选项的索引（从0开始）</param>
		''' <returns>选择成功返回True，失败返回False</returns>
		''' <remarks>
		''' 此方法是对SelectOption(selector, index.ToString(), "index")的封装，
		''' 根据选项的索引位置选择指定的选项。索引从0开始，第一个选项的索引为0。
		''' </remarks>
		Public Function SetSelectByIndex(ByVal selector As String, ByVal index As Integer) As Boolean Implements ISWWebView2Controller.SetSelectByIndex
			' The index is sent as text. For example, 2 becomes "2" with selectBy "index". A
			' negative index such as -1 is sent as "-1" without any check here.
			Return SelectOption(selector, index.ToString(), "index")
		End Function

		''' <summary>
		''' 获取下拉选择的当前选中选项文本
		''' </summary>
		''' <param name="selector">CSS选择器表达式</param>
		''' <returns>当前选中选项的value值，如果失败则返回空字符串</returns>
		''' <remarks>
		''' 此方法是GetSelectValue方法的别名，返回当前选中选项的value属性值，
		''' 而不是显示文本。如需获取显示文本，请使用GetSelectText方法。
		''' </remarks>
		Public Function GetSelectedOption(ByVal selector As String) As String Implements ISWWebView2Controller.GetSelectedOption
			' Calls the core's GetSelectedOption directly, not GetSelectValue in this file.
			Return SafeInvoke(Of String)(Function(coreWrapper As SWWebView2Core) coreWrapper.GetSelectedOption(selector), "", 180000)
		End Function

		''' <summary>
		''' 批量设置表单元素的值
		''' </summary>
		''' <param name="fieldValueMap">字段值映射，DictionaryCOM或VBScript Dictionary对象，键为元素ID或name属性值，值为要设置的值</param>
		''' <param name="baseSelector">基础选择器，用于限定搜索范围，默认为"form[id]"</param>
		''' <returns>成功设置的元素数量</returns>
		''' <remarks>
		''' 此方法可以批量设置多个表单元素的值，提高表单填写的效率。对于每个字段键值对，
		''' 会查找对应的表单元素，根据元素类型选择合适的设置方式。
		''' </remarks>
		Public Function BatchSetValues(fieldValueMap As Object, Optional ByVal baseSelector As String = "form[id]") As Integer Implements ISWWebView2Controller.BatchSetValues
			' COM callers that omit an Object argument pass System.Reflection.Missing. Both that
			' and Nothing return 0 before SafeInvoke is reached.
			If fieldValueMap Is Nothing OrElse TypeOf fieldValueMap Is System.Reflection.Missing Then
				Return 0
			End If
			' The map object goes to the core as given, whatever dictionary type it is. The
			' returned count comes from SWWebView2Core.BatchSetValues.
			Return SafeInvoke(Of Integer)(Function(coreWrapper As SWWebView2Core) coreWrapper.BatchSetValues(fieldValueMap, baseSelector), 0, 180000)
		End Function

		' ==================== Wait ====================
		' WaitForElement, WaitForElementVisible, WaitForElementHidden,
		' WaitForTextChange, WaitForElementCount, WaitForNetworkIdle
		''' <summary>
		''' 等待元素出现
		''' </summary>
		''' <param name="baseSelector">基础选择器，如："table[id][style]"，可以是axNavigate4的基础选择器，会进行规范化转换</param>
		''' <param name="timeoutSeconds">超时时间（秒）</param>
		''' <param name="searchText">可选的查找文本：-1组内等待列的宽度小于竖第一位数字为等待某一列宽度，1竖第一位数字/0为等待某一行内容为visibility:visible，否则只是检查组内是否有其他元素</param>
		''' <returns>找到元素返回True，超时返回False</returns>
		Public Function WaitForElement(ByVal baseSelector As String,
							Optional ByVal timeoutSeconds As Single = 10,
							Optional ByVal searchText As String = "", Optional ByVal preSleepMs As Integer = 100, Optional ByVal mode As Integer = 0, Optional ByVal multi As String = "and或or") As Boolean Implements ISWWebView2Controller.WaitForElement
			' Every argument, including preSleepMs, goes to the core. Unlike the Wait* methods
			' below, this one's polling runs inside SWWebView2Core, not in this file.
			Return SafeInvoke(Of Boolean)(Function(coreWrapper As SWWebView2Core) coreWrapper.WaitForElement(baseSelector, timeoutSeconds, searchText, preSleepMs, mode, multi), False, 180000)
		End Function

		''' <summary>
		''' 等待元素变为可见
		''' </summary>
		''' <param name="selector">CSS选择器表达式</param>
		''' <param name="timeoutSeconds">超时时间（秒），默认10秒</param>
		''' <param name="pollIntervalMs">轮询间隔时间（毫秒），默认200毫秒</param>
		''' <returns>元素变为可见返回True，超时返回False</returns>
		''' <remarks>
		''' 此方法会自动进行3x规范化转换。轮询检查元素是否存在且可见（visibility为visible，
		''' display不为none，offsetWidth或offsetHeight大于0）。
		''' </remarks>
		Public Function WaitForElementVisible(ByVal selector As String, Optional ByVal timeoutSeconds As Single = 10, Optional ByVal pollIntervalMs As Integer = 200) As Boolean Implements ISWWebView2Controller.WaitForElementVisible
			' The stopwatch starts before the first check, so the time taken by each ElementExists
			' and IsElementVisible call counts against the timeout.
			Dim sw As Stopwatch = Stopwatch.StartNew()
			' The limit is timeoutSeconds × 1000 in milliseconds. For example, 2.5 gives 2500, and
			' with pollIntervalMs 200 that allows at most about 13 passes. A timeout of 0 or less
			' skips the loop and returns False without checking anything.
			While sw.ElapsedMilliseconds < timeoutSeconds * 1000
				' AndAlso means IsElementVisible runs only for a selector that exists, so a
				' missing element costs one core call per pass.
				If ElementExists(selector) AndAlso IsElementVisible(selector) Then
					Return True
				End If
				' The sleep runs even when the remaining time is shorter than the interval, so the
				' method can return up to pollIntervalMs after the deadline.
				System.Threading.Thread.Sleep(pollIntervalMs)
			End While
			' Reached only after the deadline passes without a single pass seeing the element both
			' present and visible.
			Return False
		End Function

		''' <summary>
		''' 等待元素变为隐藏
		''' </summary>
		''' <param name="selector">CSS选择器表达式</param>
		''' <param name="timeoutSeconds">超时时间（秒），默认10秒</param>
		''' <param name="pollIntervalMs">轮询间隔时间（毫秒），默认200毫秒</param>
		''' <returns>元素变为隐藏返回True，超时返回False</returns>
		''' <remarks>
		''' 此方法会自动进行3x规范化转换。与WaitForElementVisible相反，
		''' 轮询检查元素是否不存在或不可见（visibility为hidden，display为none，
		''' offsetWidth和offsetHeight都为0）。
		''' </remarks>
		Public Function WaitForElementHidden(ByVal selector As String, Optional ByVal timeoutSeconds As Single = 10, Optional ByVal pollIntervalMs As Integer = 200) As Boolean Implements ISWWebView2Controller.WaitForElementHidden
			' The same polling frame as WaitForElementVisible, with the success condition
			' inverted.
			Dim sw As Stopwatch = Stopwatch.StartNew()
			While sw.ElapsedMilliseconds < timeoutSeconds * 1000
				' A missing element counts as hidden, so a selector that never matches returns
				' True on the first pass. IsElementVisible is skipped in that case because of
				' OrElse.
				If Not ElementExists(selector) OrElse Not IsElementVisible(selector) Then
					Return True
				End If
				System.Threading.Thread.Sleep(pollIntervalMs)
			End While
			' With a timeout of 0 or less this returns False at once, even when the element is
			' already hidden.
			Return False
		End Function

		''' <summary>
		''' 等待元素文本发生变化
		''' </summary>
		''' <param name="selector">CSS选择器表达式</param>
		''' <param name="timeoutSeconds">超时时间（秒），默认10秒</param>
		''' <param name="pollIntervalMs">轮询间隔时间（毫秒），默认200毫秒</param>
		''' <returns>文本变化返回True，超时返回False</returns>
		''' <remarks>
		''' 此方法会自动进行3x规范化转换。记录元素当前文本内容，然后轮询检查文本是否发生变化，
		''' 适用于动态更新的文本内容，如计数器、状态消息等。如果元素不存在，初始文本为空字符串。
		''' </remarks>
		Public Function WaitForTextChange(ByVal selector As String, Optional ByVal timeoutSeconds As Single = 10, Optional ByVal pollIntervalMs As Integer = 200) As Boolean Implements ISWWebView2Controller.WaitForTextChange
			' The baseline is read before the stopwatch starts, so the time this first read takes
			' does not count against the timeout.
			Dim initialText As String = GetElementText(selector)
			' The loop uses the same millisecond limit as the other Wait* methods: timeoutSeconds
			' × 1000.
			Dim sw As Stopwatch = Stopwatch.StartNew()
			While sw.ElapsedMilliseconds < timeoutSeconds * 1000
				Dim currentText As String = GetElementText(selector)
				' Any difference counts as a change, including a change from "" to text or from
				' text to "". For example, a counter going from "3" to "4" returns True on the
				' next poll.
				If currentText <> initialText Then
					Return True
				End If
				System.Threading.Thread.Sleep(pollIntervalMs)
			End While
			Return False
		End Function

		''' <summary>
		''' 等待元素数量达到指定值
		''' </summary>
		''' <param name="selector">CSS选择器表达式</param>
		''' <param name="expectedCount">期望的元素数量</param>
		''' <param name="timeoutSeconds">超时时间（秒），默认10秒</param>
		''' <param name="pollIntervalMs">轮询间隔时间（毫秒），默认200毫秒</param>
		''' <returns>元素数量达到期望返回True，超时返回False</returns>
		''' <remarks>
		''' 此方法会自动进行3x规范化转换。轮询检查元素数量是否等于期望值，
		''' 适用于等待特定数量的元素加载完成（如列表项、表格行等）。
		''' </remarks>
		Public Function WaitForElementCount(ByVal selector As String, ByVal expectedCount As Integer, Optional ByVal timeoutSeconds As Single = 10, Optional ByVal pollIntervalMs As Integer = 200) As Boolean Implements ISWWebView2Controller.WaitForElementCount
			' Unlike the other pollers, this one builds and runs its own script on each pass
			' instead of calling a core wrapper method.
			Dim sw As Stopwatch = Stopwatch.StartNew()
			While sw.ElapsedMilliseconds < timeoutSeconds * 1000
				' GetElementAllJs(selector) supplies an expression whose .length the wrapped
				' function returns. The script text is rebuilt on every pass.
				Dim js As String = "(function(){ return " & GetElementAllJs(selector) & ".length; })()"
				Dim countStr As String = ExecuteJS(js)
				Dim count As Integer = 0
				' When the script result does not parse as an integer, TryParse leaves count at 0.
				' Such a result therefore matches an expectedCount of 0.
				Integer.TryParse(countStr, count)
				' Only an exact match succeeds. With expectedCount 5, a page that jumps from 4 to
				' 6 items between polls keeps waiting until the timeout.
				If count = expectedCount Then
					Return True
				End If
				System.Threading.Thread.Sleep(pollIntervalMs)
			End While
			Return False
		End Function

		''' <summary>
		''' 等待网络空闲
		''' </summary>
		''' <param name="timeoutSeconds">超时时间（秒），默认30秒</param>
		''' <returns>网络空闲返回True，超时返回False</returns>
		''' <remarks>
		''' 使用WebView2的CoreWebView2.WebResourceRequested事件监控网络活动，
		''' 当最后完成请求时间超过指定时间后没有新的网络请求时返回True。
		''' </remarks>
		Public Function WaitForNetworkIdle(Optional ByVal timeoutSeconds As Single = 30,
			   Optional ByVal idleTimeMS As Integer = 300, Optional ByVal preSleepMs As Integer = 200) As Boolean Implements ISWWebView2Controller.WaitForNetworkIdle
			' The idle tracking runs inside the core. This controller only forwards the three
			' timing values.
			Return SafeInvoke(Of Boolean)(Function(coreWrapper As SWWebView2Core) coreWrapper.WaitForNetworkIdle(timeoutSeconds, idleTimeMS, preSleepMs), False, 180000)
		End Function

		''' <summary>
		''' 关闭浏览器中所有layui弹出层，同时也可关闭其他类弹出层
		''' </summary>
		''' <param name="wait">等待关闭：弹出层消失则返回1</param>
		''' <returns>是否成功关闭所有layer</returns>
		Public Function CloseAllLayers(Optional ByVal wait As Boolean = False) As Boolean Implements ISWWebView2Controller.CloseAllLayers
			' wait goes straight to the core. How long that takes is bounded by
			' SWWebView2Core.CloseAllLayers, not by any loop in this file.
			Return SafeInvoke(Of Boolean)(Function(coreWrapper As SWWebView2Core) coreWrapper.CloseAllLayers(wait), False, 180000)
		End Function

		''' <summary>
		''' 按标题关闭 -> 按钮关闭 -> 按关联元素关闭 -> 按layer-index关闭(指定)
		''' </summary>
		Public Function CloseLayer(Optional ByVal buttonText As String = "关闭", Optional ByVal closeMode As String = "button",
								   Optional ByVal context As String = "", Optional ByVal layerIndex As Integer = -1,
								   Optional ByVal wait As Boolean = False) As Boolean Implements ISWWebView2Controller.CloseLayer
			' All five arguments are forwarded in order. The sequence of strategies named in the
			' summary is carried out in the core.
			Return SafeInvoke(Of Boolean)(Function(coreWrapper As SWWebView2Core) coreWrapper.CloseLayer(buttonText, closeMode, context, layerIndex, wait), False, 180000)
		End Function

		' ==================== 弹窗等待函数 ====================

		''' <summary>
		''' 等待弹窗出现
		''' </summary>
		Public Function WaitLayerDialog(Optional ByVal timeoutSeconds As Single = 10,
										Optional ByVal expectedTitle As String = "",
										Optional ByVal preSleepMs As Integer = 100) As Boolean Implements ISWWebView2Controller.WaitLayerDialog
			' expectedTitle "" is forwarded as is. How an empty title is matched is up to the
			' core.
			Return SafeInvoke(Of Boolean)(Function(coreWrapper As SWWebView2Core) coreWrapper.WaitLayerDialog(timeoutSeconds, expectedTitle, preSleepMs), False, 180000)
		End Function

		' ==================== 弹窗信息获取函数 ====================

		''' <summary>
		''' 获取layer弹出层标题
		''' </summary>
		Public Function GetLayerTitle(Optional ByVal context As String = "", Optional ByVal layerIndex As Integer = -1) As String Implements ISWWebView2Controller.GetLayerTitle
			' context and layerIndex go to the core. A layerIndex of -1 is the default passed down
			' unchanged.
			Return SafeInvoke(Of String)(Function(coreWrapper As SWWebView2Core) coreWrapper.GetLayerTitle(context, layerIndex), "", 180000)
		End Function

		''' <summary>
		''' 获取layer弹出层内容文本
		''' </summary>
		Public Function GetLayerContent(Optional ByVal maxLength As Integer = 500, Optional ByVal context As String = "", Optional ByVal layerIndex As Integer = -1) As String Implements ISWWebView2Controller.GetLayerContent
			' maxLength goes to the core, which applies any truncation. The default is 500.
			Return SafeInvoke(Of String)(Function(coreWrapper As SWWebView2Core) coreWrapper.GetLayerContent(maxLength, context, layerIndex), "", 180000)
		End Function

		''' <summary>
		''' 检查弹出层是否存在
		''' </summary>
		Public Function IsLayerExists(Optional ByVal searchAllFrames As Boolean = True, Optional ByVal layerIndex As Integer = -1) As Boolean Implements ISWWebView2Controller.IsLayerExists
			' searchAllFrames defaults to True, so by default the core is asked to look beyond the
			' main frame.
			Return SafeInvoke(Of Boolean)(Function(coreWrapper As SWWebView2Core) coreWrapper.IsLayerExists(searchAllFrames, layerIndex), False, 180000)
		End Function

		' ==================== 弹窗按钮操作函数 ====================

		''' <summary>
		''' 点击layer内按钮
		''' </summary>
		Public Function ClickLayerButton(ByVal buttonText As String, Optional ByVal context As String = "", Optional ByVal layerIndex As Integer = -1, Optional ByVal wait As Boolean = False) As Boolean Implements ISWWebView2Controller.ClickLayerButton
			' Only buttonText and wait reach the core. The two empty positions leave the core's
			' context and layer-index parameters at their own defaults.
			Return SafeInvoke(Of Boolean)(Function(coreWrapper As SWWebView2Core) coreWrapper.ClickLayerButton(buttonText, , , wait), False, 180000)
		End Function

		' ==================== 弹窗表单操作函数 ====================

		''' <summary>
		''' 获取layer内表格行数
		''' </summary>
		Public Function GetLayerTableRows(Optional ByVal tableSelector As String = "table", Optional ByVal context As String = "", Optional ByVal layerIndex As Integer = -1) As Integer Implements ISWWebView2Controller.GetLayerTableRows
			' The default is 0, so "no table" and "table with no rows" give the same result to
			' callers.
			Return SafeInvoke(Of Integer)(Function(coreWrapper As SWWebView2Core) coreWrapper.GetLayerTableRows(tableSelector, context, layerIndex), 0, 180000)
		End Function

		''' <summary>
		''' 序列化layer内的表单数据
		''' </summary>
		Public Function SerializeLayerForm(Optional ByVal fieldList As String = "", Optional ByVal context As String = "", Optional ByVal layerIndex As Integer = -1) As String Implements ISWWebView2Controller.SerializeLayerForm
			Return SafeInvoke(Of String)(Function(coreWrapper As SWWebView2Core) As String
											 ' The script reads the first div whose id contains
											 ' "layui-layer" and the first form inside it. It
											 ' returns "{}" when either is missing. Checkboxes
											 ' give true or false, and a radio group adds its key
											 ' only when one button in it is checked. When two
											 ' fields share a name, the later one overwrites the
											 ' earlier, so a result might look like
											 ' {"a":"x","b":true}.
											 Dim script As String = "(function(){ var layer=document.querySelector('div[id*=""layui-layer""]'); if(!layer) return '{}'; var form=layer.querySelector('form'); if(!form) return '{}'; var fields={}; var inputs=form.querySelectorAll('input[name],select[name],textarea[name]'); for(var i=0;i<inputs.length;i++){ var el=inputs[i]; var tag=el.tagName.toLowerCase(); if(tag==='select') fields[el.name]=el.value; else if(el.type==='checkbox') fields[el.name]=el.checked; else if(el.type==='radio'){ if(el.checked) fields[el.name]=el.value; } else fields[el.name]=el.value; } return JSON.stringify(fields); })()"
											 ' The string from ExecuteJS is returned as is. The
											 ' "{}" default given to SafeInvoke has the same shape
											 ' as the script's empty case.
											 Return coreWrapper.ExecuteJS(script)
										 End Function, "{}", 180000)
		End Function

		''' <summary>
		''' 处理JavaScript原生对话框（alert/confirm/prompt）
		''' </summary>
		Public Function HandleDialog(Optional ByVal action As String = "accept", Optional ByVal promptText As String = "") As Boolean Implements ISWWebView2Controller.HandleDialog
			' The fields are written before the handler is attached, so an already-attached
			' handler uses the new action and prompt text from the next dialog onward.
			_dialogAction = action
			_dialogPromptText = promptText
			' Nothing in this file sets _autoHandleDialog back to False, so handling stays on once
			' this method has been called.
			_autoHandleDialog = True

			' The lambda needs coreWrapper.Core to reach the ScriptDialogOpening event. The
			' attachment therefore happens inside SafeInvoke, not directly on the controller.
			Return SafeInvoke(Of Boolean)(Function(coreWrapper As SWWebView2Core) As Boolean
																		Try
																			' 移除已有的事件处理器
																			RemoveHandler coreWrapper.Core.ScriptDialogOpening, AddressOf OnScriptDialogOpening
																			' 添加新的事件处理器
																			AddHandler coreWrapper.Core.ScriptDialogOpening, AddressOf OnScriptDialogOpening
																			' Removing the handler first means repeated calls to
																			' HandleDialog leave a single subscription, not one
																			' per call.
																			Return True
																		Catch
																			' An exception while detaching or attaching returns
																			' False, but the three fields set above keep their
																			' new values.
																			Return False
																		End Try
																	End Function, False, 180000)
		End Function

		''' <summary>
		''' 脚本对话框打开事件处理
		''' </summary>
		Private Sub OnScriptDialogOpening(sender As Object, e As CoreWebView2ScriptDialogOpeningEventArgs)
			' The flag is checked on every dialog, so clearing _autoHandleDialog turns off
			' handling without detaching the handler.
			If Not _autoHandleDialog Then Return

			' The action is lower-cased before matching, so "Accept" and "OK" behave like "accept"
			' and "ok". Any other action leaves Accept uncalled.
			Select Case _dialogAction.ToLower()
				Case "accept", "ok"
					' ResultText is set only for prompts. For alert and confirm dialogs, only
					' Accept is called.
					If e.Kind = CoreWebView2ScriptDialogKind.Prompt Then
						e.ResultText = _dialogPromptText ' 如果是prompt对话框，设置输入文本
					End If
					' Accept is called after ResultText has been set, so a prompt dialog receives
					' _dialogPromptText as its answer.
					e.Accept()
				Case Else
			End Select
		End Sub

		' ==================== 子页面处理函数 ====================

		''' <summary>
		''' 获取子页面信息
		''' </summary>
		''' <param name="containerSelector">分页容器选择器，默认为".fixed-table-pagination"</param>
		''' <returns>包含4个元素的数组：(0)总记录数, (1)当前页码, (2)每页条数, (3)总页数</returns>
		Public Function SubPageInfo(Optional ByVal containerSelector As String = ".fixed-table-pagination", Optional ByVal 返数组_0总记录数1当前页码2每页条数3总页数 As String = "") As Integer() Implements ISWWebView2Controller.SubPageInfo
			' New Integer(3) {} declares upper bound 3, so the default is four zeros, matching the
			' four slots the summary describes. The second argument goes to the core unchanged.
			Return SafeInvoke(Of Integer())(Function(coreWrapper As SWWebView2Core) coreWrapper.SubPageInfo(containerSelector, 返数组_0总记录数1当前页码2每页条数3总页数), New Integer(3) {}, 180000)
		End Function

		''' <summary>
		''' 跳转到指定页
		''' </summary>
		''' <param name="pageNum">目标页码</param>
		''' <param name="containerSelector">分页容器选择器，默认为".fixed-table-pagination"</param>
		''' <param name="wait">是否等待页面加载，默认为True</param>
		''' <returns>成功返回True，失败返回False</returns>
		Public Function SubPageGoTo(ByVal pageNum As Integer, Optional ByVal containerSelector As String = ".fixed-table-pagination", Optional ByVal wait As Boolean = True) As Boolean Implements ISWWebView2Controller.SubPageGoTo
			' pageNum is not range-checked here. Values such as 0, or pages beyond the last, are
			' handled by the core.
			Return SafeInvoke(Of Boolean)(Function(coreWrapper As SWWebView2Core) coreWrapper.SubPageGoTo(pageNum, containerSelector, wait), False, 180000)
		End Function

		''' <summary>
		''' 跳转到下一页
		''' </summary>
		''' <param name="containerSelector">分页容器选择器，默认为".fixed-table-pagination"</param>
		''' <param name="wait">是否等待页面加载，默认为True</param>
		''' <returns>成功返回True，失败返回False</returns>
		Public Function SubPageNext(Optional ByVal containerSelector As String = ".fixed-table-pagination", Optional ByVal wait As Boolean = True) As Boolean Implements ISWWebView2Controller.SubPageNext
			' Together with SubPagePrev and SubPageFirst, this shares the default container
			' ".fixed-table-pagination" and the default wait of True.
			Return SafeInvoke(Of Boolean)(Function(coreWrapper As SWWebView2Core) coreWrapper.SubPageNext(containerSelector, wait), False, 180000)
		End Function

		''' <summary>
		''' 跳转到上一页
		''' </summary>
		''' <param name="containerSelector">分页容器选择器，默认为".fixed-table-pagination"</param>
		''' <param name="wait">是否等待页面加载，默认为True</param>
		''' <returns>成功返回True，失败返回False</returns>
		Public Function SubPagePrev(Optional ByVal containerSelector As String = ".fixed-table-pagination", Optional ByVal wait As Boolean = True) As Boolean Implements ISWWebView2Controller.SubPagePrev
			' The same pass-through as SubPageNext, calling the core's SubPagePrev.
			Return SafeInvoke(Of Boolean)(Function(coreWrapper As SWWebView2Core) coreWrapper.SubPagePrev(containerSelector, wait), False, 180000)
		End Function

		''' <summary>
		''' 跳转到第一页
		''' </summary>
		''' <param name="containerSelector">分页容器选择器，默认为".fixed-table-pagination"</param>
		''' <param name="wait">是否等待页面加载，默认为True</param>
		''' <returns>成功返回True，失败返回False</returns>
		Public Function SubPageFirst(Optional ByVal containerSelector As String = ".fixed-table-pagination", Optional ByVal wait As Boolean = True) As Boolean Implements ISWWebView2Controller.SubPageFirst
			' The same pass-through as SubPageNext. To go to a specific page, use SubPageGoTo.
			Return SafeInvoke(Of Boolean)(Function(coreWrapper As SWWebView2Core) coreWrapper.SubPageFirst(containerSelector, wait), False, 180000)
		End Function

#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
	End Class
End Namespace
