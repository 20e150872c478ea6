namespace pelviRen.My
{
    internal partial class MyApplication
    {
    }
}
