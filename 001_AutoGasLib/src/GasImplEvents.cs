namespace AutoGasLib
{
}
