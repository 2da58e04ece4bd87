namespace CipherModel
{
    /// <summary>
    /// Key is stored by reference, not copied. Both 16-byte blocks start equal to the initial
    /// value; a shorter value leaves the rest zero.
    /// </summary>
    class CipherContext
    {
        public byte[] Key;
        public int KeySize;
        public byte[] CounterBlock;
        public byte[] StateBlock;

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public CipherContext(byte[] key, int keySize, byte[] initialBlock)
        {
            Counters.MetricsHelper.Initialize();
            CounterBlock = new byte[16];
            StateBlock = new byte[16];
            Key = key;
            KeySize = keySize;
            // An initial value longer than 16 bytes makes Array.Copy throw.
            System.Array.Copy(initialBlock, CounterBlock, initialBlock.Length);
            System.Array.Copy(initialBlock, StateBlock, initialBlock.Length);
        }
    }
}
