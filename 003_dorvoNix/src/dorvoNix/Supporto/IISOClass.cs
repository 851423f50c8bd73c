// IISOClass: the interface beldenoISOClass declares; the class exposes its API as statics, so it holds no members.
namespace dorvoNix
{
    public interface IISOClass
    {
    }
}
