/*
 * Declares a contract for objects that can restore their default state.
 */
namespace FendeLor
{
    public interface IDefaultValues
    {
        void ResetToDefault();
    }
}
