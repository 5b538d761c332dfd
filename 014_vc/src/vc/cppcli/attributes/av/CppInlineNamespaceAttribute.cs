/*
 * Assembly-level marker attribute that may repeat; its one string argument is accepted and
 * ignored.
 */
using System;
using vc.cppcli;

namespace vc.cppcli.attributes.av
{
    [AttributeUsage(AttributeTargets.Assembly, AllowMultiple = true)]
    class CppInlineNamespaceAttribute : Attribute { public CppInlineNamespaceAttribute(string _) { } }
}
