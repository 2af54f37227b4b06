''' <summary>
''' Holds the application's Chinese user messages as string constants, grouped by prefix: C for
''' general prompts and validation, CA for add, CU for save, CD for delete, CS for search and
''' export, and CI for import. Texts containing {0} or {1} are templates to be filled through
''' String.Format with a field or record name.
''' </summary>
Public Class MessageCode
    Public Const C001 As String = "操作失败,请抓取画面与管理员联系!"
    Public Const C002 As String = "页面过期，请关掉页面并重新打开页面"
    Public Const C003 As String = "{0}失败, {1}不存在或已删除."

    Public Const C005 As String = "确认删除?"
    Public Const C006 As String = "确认继续操作?"
    Public Const C007 As String = "请至少输入一项数据."
    Public Const C008 As String = "请至少选择一项数据."
    Public Const C009 As String = "'{0}'不能为空,请输入."
    Public Const C010 As String = "'{0}' 须为空."
    Public Const C011 As String = "'{0}' 格式不正确,应为数字."
    Public Const C012 As String = "确认保存?"

    Public Const CA01 As String = "添加成功.再按确定后可继续录入新的资料."
    Public Const CA02 As String = "添加失败,请复制错误页面并联系系统管理员."
    Public Const CA03 As String = "添加失败,{0}已经存在"
    ''' <summary>
    ''' Texts ending in '=' are prefixes: the caller appends the error code directly after them, as
    ''' also done with CU05, CD05 and CI07.
    ''' </summary>
    Public Const CA05 As String = "添加失败,请复制错误页面并联系系统管理员.错误代码="


    Public Const CU01 As String = "保存成功."
    Public Const CU02 As String = "保存失败,请复制错误页面并联系系统管理员."
    Public Const CU03 As String = "添加失败,'{0}已经存在.'"
    Public Const CU05 As String = "保存失败,请复制错误页面并联系系统管理员.错误代码="
    Public Const CU06 As String = "保存成功,但有些数据不能成功保存，请打开日志检查错误信息"
    ''' <summary>
    ''' VB string literals have no escape sequences, so \n here is a backslash followed by n, not a
    ''' line break; it only becomes one if the receiving side, such as client script, interprets it.
    ''' </summary>
    Public Const CU07 As String = "保存失败:\n"

    Public Const CD01 As String = "删除成功."
    Public Const CD02 As String = "删除失败,请复制错误页面并联系系统管理员."
    Public Const CD03 As String = "删除失败,该记录已经被使用,不能被删除."
    Public Const CD05 As String = "删除失败,请复制错误页面并联系系统管理员.错误代码="

    Public Const CS01 As String = "搜索失败,记录不存在."
    Public Const CS02 As String = "记录已存在."
    Public Const CS03 As String = "导出失败,找不到记录"
    Public Const CS04 As String = "导出成功."

    Public Const CI01 As String = "导入成功完成."
    Public Const CI02 As String = "导入完成,但有些数据不能成功导入，请打开日志检查错误信息"
    Public Const CI03 As String = "导入失败,请选择导入档."
    Public Const CI04 As String = "导入失败,导入档的格式错误,请选择正确格式的档进行导入,你可以下载接口上提供的样式文件,并将数据填入保存后,再重新导入档."
    Public Const CI05 As String = "导入失败,请复制错误页面并联系系统管理员."
    Public Const CI07 As String = "导入失败,错误代码="
    Public Const CI08 As String = "导入失败,请打开日志检查错误信息"

End Class
