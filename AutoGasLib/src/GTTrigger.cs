/*
 * Holds a single smoke opacity value, which Clear zeroes and which Write and Read pass straight to
 * the Opacity's own serialization.
 */
namespace AutoGasLib
{
    public class GTTrigger
    {
        public Opacity smoke;
        
        public GTTrigger()
        {
            smoke = new Opacity();
        }
        public void Clear()
        {
            smoke.val = 0;
        }
        //
        // Serialize data
        //
        public bool Write(EndianStream stream)
        {
            smoke.Write(stream);
            return true;
        }
        //
        // Deserialize data
        //
        public bool Read(EndianStream stream)
        {
            smoke.Read(stream);

            return true;
        }

    }
}
