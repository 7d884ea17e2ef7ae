namespace EvraTra.My
{
}
