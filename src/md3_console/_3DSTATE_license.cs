/*
 * Registers a license with the native 3DSTATE8 library: the public method turns the registration
 * number into an integer offset from a fixed seed, scales it by a tick-count factor, and returns
 * the native result unchanged.
 */
using System;
using System.Runtime.InteropServices;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace md3_console
{
    [StandardModule()]
    internal sealed class _3DSTATE_license
    {
        /// <summary>
        /// VBByRefStr passes each string by reference as ANSI text, so the native side gets
        /// writable buffers.
        /// </summary>
        [DllImport("3DSTATE8", EntryPoint = "STATE_engine_register_license", SetLastError = true, CharSet = CharSet.Ansi, ExactSpelling = true)]
        private static extern int STATE_engine_register_license(
            [MarshalAs(UnmanagedType.VBByRefStr)] ref string decleration_text,
            [MarshalAs(UnmanagedType.VBByRefStr)] ref string your_full_name,
            [MarshalAs(UnmanagedType.VBByRefStr)] ref string password,
            [MarshalAs(UnmanagedType.VBByRefStr)] ref string company,
            [MarshalAs(UnmanagedType.VBByRefStr)] ref string product_name,
            double registration_number1,
            double register_number2
        );

        /// <summary>
        /// The password must be non-empty, because its first character is read; an empty or null
        /// password throws before the native call.
        /// </summary>
        public static int STATE_register_license(
            string decleration_text,
            string your_full_name,
            string password,
            string company,
            string product_name,
            double registration_number
        )
        {
            double floor_function;
            double seed_number;

            seed_number = 3.14596543d;
            seed_number = 5860000.5345534d;
            floor_function = 111.0d;

            // With seed 5860000.5345534 the sum exceeds 111 for any character code, so seed
            // becomes 5860111.
            if ((seed_number + Strings.Asc(password[0]) > floor_function))
                seed_number = Math.Floor(seed_number + floor_function);

            // The checked cast throws OverflowException outside the int range. For example,
            // 5860200.7 gives floor(89.7) = 89.
            int argnum_ = checked((int)Math.Round(Math.Floor(registration_number - seed_number)));

            double registration_number_oy1;
            double registration_number_oy2;

            registration_number_oy1 = Environment.TickCount * -3.141592653589793d;
            // The second value is the first times (seed + argnum_), so their ratio carries that
            // sum while the tick-count factor changes per call.
            registration_number_oy2 = (seed_number + argnum_) * registration_number_oy1;

            return STATE_engine_register_license(
                ref decleration_text,
                ref your_full_name,
                ref password,
                ref company,
                ref product_name,
                registration_number_oy1,
                registration_number_oy2
            );
        }
    }
}
