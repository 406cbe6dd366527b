// PortCheck.cs names this namespace; the port probe itself needs nothing from it.
namespace SELDARIO.ExternalTools
{
}
