/*
 * Validates a Georgian IBAN with the ISO 13616 mod-97 rule. Spaces are dropped and lowercase
 * letters upper-cased, then the result must be 22 characters and pass the Left(2) comparison
 * against GE. The rearranged digits must then leave remainder 1.
 */
using System;
using QuataVik.Core;
using eInvoicing;

public sealed class IBAN
{
    private IBAN()
    {
    }

    public static bool Check(string iban)
    {
        checked
        {
            string invIban = iban;
            iban = "";
            int check = 0;
            int len;

            int icnt;
            for (icnt = 0; icnt <= invIban.Length - 1; icnt++)
            {
                char ch = invIban[icnt];
                if (ch != ' ')
                {
                    if ((ch >= 'a') && (ch <= 'z'))
                        iban += char.ToUpper(ch).ToString();
                    else
                        iban += ch.ToString();
                }
            }

            len = iban.Length;
            if (len != 22)
                return false;
            if (iban.Left(2) != "GE")
                return false;
            int i0;
            for (i0 = 0; i0 <= len - 1; i0++)
            {
                int val = 0;
                // Starting at index 4 and wrapping round moves the first four characters to the
                // end, as the mod-97 rule requires.
                char c = iban[(i0 + 4) % len];
                if ((c >= '0') && (c <= '9'))
                    val = System.Convert.ToInt32(c) - System.Convert.ToInt32('0');
                else if ((c >= 'A') && (c <= 'Z'))
                {
                    val = System.Convert.ToInt32(c) - System.Convert.ToInt32('A');
                    // A letter counts as two digits, 10 to 35: G gives val 6, so a tens digit of 1
                    // and a units digit of 6, which is 16.
                    check = (check * 10 + (val / 10 + 1)) % 97;
                    val %= 10;
                }
                else
                    return false;

                check = (check * 10 + val) % 97;
            }

            return (check == 1);
        }
    }
}
