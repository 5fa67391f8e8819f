Namespace ToolsFun
End Namespace
