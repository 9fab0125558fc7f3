// Stand-in for the vendor's shared web assembly (namespace Infragistics.WebUI.Shared):
// only the members that 003 and 004 call, written from their callers.
namespace Infragistics.WebUI.Shared
{
}
