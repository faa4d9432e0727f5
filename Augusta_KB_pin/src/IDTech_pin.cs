/*
 * Declares a private, field-only record nested in IDTech_pin, with no methods or validation.
 */
using System.Security.Cryptography;

namespace Augusta_KB_pin {
  partial class IDTech_pin {
    #region Class Implementation
    private class SecureMessage {
      public byte function;
      /// <summary>
      /// Nothing here checks that minLen is at most maxLen.
      /// </summary>
      public int minLen;
      public int maxLen;
      public string line1;
      public string line2;
      public byte[] signature;
    }
    #endregion
  }
}
