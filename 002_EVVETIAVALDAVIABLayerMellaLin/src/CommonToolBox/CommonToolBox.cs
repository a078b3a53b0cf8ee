// EVVETIA.CommonToolBox and EVVETIA.CommonToolBox.FileTools: VALDAVIAConfig.cs and
// ValdaViaServerStatus.cs import both and use nothing from them, so only the namespaces are declared.
namespace EVVETIA.CommonToolBox
{
}

namespace EVVETIA.CommonToolBox.FileTools
{
}
