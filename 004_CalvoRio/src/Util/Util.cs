// CalvoRio.Util is imported by AliYunUpLoad.cs and CloudResult.cs, but nothing of it is used.
namespace CalvoRio.Util
{
}
