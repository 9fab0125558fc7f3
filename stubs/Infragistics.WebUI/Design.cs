// Stand-in for the vendor's web design-time assembly (namespace Infragistics.WebUI.Design):
// only the members that 003 and 004 call, written from their callers.
namespace Infragistics.WebUI.Design
{
}
