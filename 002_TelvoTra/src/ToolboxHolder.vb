' Holds a single private InteropToolbox instance in a hidden-name module.
Imports Microsoft.InteropFormTools

<HideModuleName()> _
Module ToolboxHolder

	Private g_tools As New InteropToolbox

End Module
