using System.Management;

namespace AutoGasLib
{
}
