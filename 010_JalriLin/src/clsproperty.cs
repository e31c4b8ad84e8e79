using JalriLin;
using System.Globalization;
using System.Resources;


namespace JalriLin
{
    class clsproperty
    {
        /// <summary>
        /// Variable to store the language
        /// </summary>
        CultureInfo cinfo;
    }
}
