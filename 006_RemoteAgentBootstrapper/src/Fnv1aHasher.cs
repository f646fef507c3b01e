/// <summary>
/// Hashes a string's UTF-16 code units with 32-bit FNV-1a (XOR each unit, then multiply); a null
/// string yields 0.
/// </summary>
internal sealed class Fnv1aHasher
{
    internal static uint ComputeStringHash(string s)
    {
        uint result = 0U;
        bool flag = s != null;
        if (flag)
        {
            result = 2166136261U;
            for (int i = 0; i < s.Length; i++)
            {
                result = (((uint)s[i] ^ result) * 16777619U);
            }
        }
        return result;
    }

}
