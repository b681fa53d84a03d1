/*
 * Loads the AVCleaner application context, then runs one cleaning pass.
 */
using System;
using SyvonixCommon;
namespace AVCleaner
{
    class Program
    {
        static void Main()
        {
            AppContext.LoadDefaultContext("AVCleaner", false);
            Cleaner.GetInstance().Clean();
        }
    }
}
