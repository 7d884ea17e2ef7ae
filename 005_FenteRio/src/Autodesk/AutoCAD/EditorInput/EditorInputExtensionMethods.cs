using Autodesk.AutoCAD.EditorInput;
using System;
using System.Linq.Expressions;
using System.Reflection;

namespace Autodesk.AutoCAD.EditorInput
{
    /// <summary>
    /// Placed in the AutoCAD EditorInput namespace so Command shows up on Editor without an extra
    /// using directive.
    /// </summary>
    public static class EditorInputExtensionMethods
    {
        /// <summary>
        /// Reflection and expression compilation run once, when the type is first used. If
        /// RunCommand is not found, GetMethod returns null and that first use fails with a
        /// TypeInitializationException.
        /// </summary>
        static Func<Editor, object[], PromptStatus> runCommand = GenerateRunCommand();

        public static PromptStatus Command(this Editor editor, params object[] args)
        {
            if (editor == null)
            {
                throw new ArgumentNullException("editor");
            }
            // Arguments are passed unchanged as the command tokens; null editor is rejected here
            // because the compiled call would otherwise throw inside the delegate.
            return runCommand(editor, args);
        }
        private static Func<Editor, object[], PromptStatus> GenerateRunCommand()
        {
            //we are getting a reference to the editor's
            //private RunCommand method that has the following signature:
            //private PromptStatus RunCommand(object[] args);
            MethodInfo runcommand = typeof(Editor).GetMethod("RunCommand",
            BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.Public);

            // build a lambda function: Func<Editor, object[], PromptStatus> 
            ParameterExpression instance = Expression.Parameter(typeof(Editor), "instance");
            ParameterExpression param = Expression.Parameter(typeof(object[]), "args");
            // A compiled delegate avoids calling MethodInfo.Invoke through reflection on every
            // call.
            return Expression.Lambda<Func<Editor, object[], PromptStatus>>(Expression.Call(instance, runcommand, param), instance, param).Compile();
        }
    }
}
