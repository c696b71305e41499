using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using Xunit.Abstractions;
using Xunit.Sdk;

/// <summary>
/// Test helper: runs a program's Main on a UI thread of its own, as the program starts, and
/// reaches its window from the test thread.
/// </summary>
public class ProgramWindow<T> : IDisposable where T : Form
{
	public readonly Thread UiThread;
	public readonly T Form;
	readonly string exitButton;

	public ProgramWindow () : this (null)
	{
	}

	/// <summary>exitButton, if given, ends the program when the tests are done with it.</summary>
	protected ProgramWindow (string exitButton)
	{
		this.exitButton = exitButton;
		UiThread = new Thread (() => typeof (T).Assembly.EntryPoint.Invoke (null, null));
		UiThread.SetApartmentState (ApartmentState.STA);
		UiThread.Start ();
		Form = WaitFor (() => Find<T> ());
	}

	public void Dispose ()
	{
		if (exitButton != null && UiThread.IsAlive)
		{
			ClickLater (exitButton);
			UiThread.Join (10000);
		}
	}

	/// <summary>The program's open window of that type, once it shows.</summary>
	public static D Find<D> () where D : Form
	{
		return Application.OpenForms.OfType<D> ().FirstOrDefault (f => f.Visible);
	}

	public static object Get (object owner, string field)
	{
		for (Type t = owner.GetType (); t != null; t = t.BaseType)
		{
			FieldInfo f = t.GetField (field, BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic);
			if (f != null)
				return f.GetValue (owner);
		}
		throw new MissingFieldException (owner.GetType ().Name, field);
	}

	public static R WaitFor<R> (Func<R> found, int timeout = 15000)
	{
		DateTime end = DateTime.Now.AddMilliseconds (timeout);
		R result;
		while (EqualityComparer<R>.Default.Equals (result = found (), default (R)) && DateTime.Now < end)
			Thread.Sleep (20);
		return result;
	}

	/// <summary>Runs on the UI thread and waits for it.</summary>
	public R Ui<R> (Func<R> work)
	{
		return (R) Form.Invoke (work);
	}

	public void Ui (Action work)
	{
		Form.Invoke (work);
	}

	public string Text (string control)
	{
		return Ui (() => ((Control) Get (Form, control)).Text);
	}

	/// <summary>Whether the control's text comes to contain text.</summary>
	public bool Shows (string control, string text)
	{
		return WaitFor (() => Text (control).Contains (text));
	}

	/// <summary>The number in a text box, 0 while it is empty.</summary>
	public int Count (string textBox)
	{
		string text = Text (textBox);
		return text == "" ? 0 : int.Parse (text);
	}

	public void Click (string button)
	{
		Ui (() => ((Button) Get (Form, button)).PerformClick ());
	}

	/// <summary>The text of the message box that the program shows, which is then closed.</summary>
	public string MessageBoxText ()
	{
		Form box = WaitFor (() => Application.OpenForms.OfType<Form> ().FirstOrDefault (f => f.Visible && f.GetType ().Name == "MessageBoxForm"));
		Ui (() => box.Close ());
		return (string) Get (box, "msgbox_text");
	}

	/// <summary>Presses the exit button: whether Main and the window's named threads then end.</summary>
	public bool ExitEnds (string button, params string[] threads)
	{
		return Ends (() => ClickLater (button), threads);
	}

	/// <summary>Closes the window as its title bar does: whether Main and the named threads then end.</summary>
	public bool CloseEnds (params string[] threads)
	{
		return Ends (() => Form.BeginInvoke ((Action) Form.Close), threads);
	}

	bool Ends (Action close, string[] threads)
	{
		Thread[] workers = threads.Select (t => (Thread) Get (Form, t)).ToArray ();
		close ();
		return UiThread.Join (10000) && workers.All (t => t.Join (10000));
	}

	/// <summary>Clicks without waiting, for a button that opens a modal dialog.</summary>
	public IAsyncResult ClickLater (string button)
	{
		return Form.BeginInvoke ((Action) (() => ((Button) Get (Form, button)).PerformClick ()));
	}
}

/// <summary>Runs a class's tests in the order of their names.</summary>
public class ByName : ITestCaseOrderer
{
	public IEnumerable<C> OrderTestCases<C> (IEnumerable<C> testCases) where C : ITestCase
	{
		return testCases.OrderBy (c => c.TestMethod.Method.Name);
	}
}
