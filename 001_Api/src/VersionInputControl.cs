/*
 * A WinForms control edits a System.Version as four text boxes (major, minor, build, revision)
 * backed by four int fields, where -1 in build or revision means that part is absent, as in
 * System.Version. TextChanged handlers parse the typed text into the fields, while Leave handlers
 * and UpdateAllTextBoxes write the fields back as text. CurrentVersion builds the result from the
 * fields. Typing a period moves focus to the next box, and a full dotted version string can be
 * spread across all fields at once.
 */
using System;
using System.Globalization;
using System.Text.RegularExpressions;
using System.Windows.Forms;

#pragma warning disable CA1010 // Generic interface should also be implemented
internal class VersionInputControl : UserControl
#pragma warning restore CA1010 // Generic interface should also be implemented
{
    /// <summary>
    /// Both major and minor fall back to 0 when their text does not parse.
    /// </summary>
    private int major;
    private int minor;
    /// <summary>
    /// A value of -1 here and in build marks an absent part; build being -1 implies revision is -1
    /// too.
    /// </summary>
    private int revision;
    private int build;
    private TextBox majorTextBox;
    private Label label1;
    private Label label2;
    private Label label3;
    private Label label4;
    private TextBox minorTextBox;
    private TextBox buildTextBox;
    private TextBox revisionTextBox;
    private System.ComponentModel.IContainer components = null;

    public VersionInputControl(Version version, bool readOnly)
    {
        InitializeComponent();

        // A read-only control disables the four boxes but still displays the version.
        if (readOnly)
        {
            majorTextBox.Enabled = minorTextBox.Enabled = buildTextBox.Enabled = revisionTextBox.Enabled = false;
        }

        major = version.Major;
        minor = version.Minor;
        revision = version.Revision;
        build = version.Build;

        UpdateAllTextBoxes();
    }

    public Version CurrentVersion
    {
        get
        {
            // A missing build drops revision too, so major 2, minor 5, build -1 yields 2.5 even if
            // revision holds a value.
            if (build < 0)
            {
                return new Version(major, minor);
            }

            if (revision < 0)
            {
                return new Version(major, minor, build);
            }

            return new Version(major, minor, build, revision);
        }
    }

    private void MajorTextBox_TextChanged(object sender, EventArgs e)
    {
        if (TryApplyVersionText(majorTextBox.Text))
        {
            return;
        }

        // Text that is not a whole dotted version is taken as this single part.
        major = ParseNumber(majorTextBox.Text);
    }

    private void MinorTextBox_TextChanged(object sender, EventArgs e)
    {
        if (TryApplyVersionText(majorTextBox.Text))
        {
            return;
        }

        minor = ParseNumber(minorTextBox.Text);
    }

    private void BuildTextBox_TextChanged(object sender, EventArgs e)
    {
        if (TryApplyVersionText(majorTextBox.Text))
        {
            return;
        }

        if (buildTextBox.Text.Trim().Length > 0)
        {
            build = ParseNumber(buildTextBox.Text);
        }
        else
        {
            // Revision is cleared along with build, because a Version cannot carry a revision
            // without a build.
            build = -1;
            if (revision >= 0)
            {
                revision = -1;
            }
        }
    }

    private void RevisionTextBox_TextChanged(object sender, EventArgs e)
    {
        if (TryApplyVersionText(majorTextBox.Text))
        {
            return;
        }

        if (revisionTextBox.Text.Trim().Length > 0)
        {
            revision = ParseNumber(revisionTextBox.Text);
            // A revision needs a build, so entering revision 7 on 1.2 gives build 0 and 1.2.0.7.
            if (build == -1)
            {
                build = 0;
            }
        }
        else
        {
            revision = -1;
        }
    }

    private void MajorTextBox_Leave(object sender, EventArgs e)
    {
        UpdateMajorTextBox();
    }

    private void MinorTextBox_Leave(object sender, EventArgs e)
    {
        UpdateMinorTextBox();
    }

    private void BuildTextBox_Leave(object sender, EventArgs e)
    {
        // Build and revision are redrawn together because each box's handler can change the
        // other's field.
        UpdateBuildTextBox();
        UpdateRevisionTextBox();
    }

    private void RevisionTextBox_Leave(object sender, EventArgs e)
    {
        UpdateBuildTextBox();
        UpdateRevisionTextBox();
    }

    private void TextBox_KeyDown(object sender, KeyEventArgs e)
    {
        // The main-keyboard period and the numpad decimal key both move focus to the next box
        // instead of inserting a character.
        if (e.KeyValue == (int)Keys.OemPeriod || e.KeyValue == (int)Keys.Decimal)
        {
            e.SuppressKeyPress = true;

            // This moves forward through tab stops only, without entering nested controls or
            // wrapping past the last box.
            SelectNextControl((Control)sender, true, true, false, false);
        }
    }

    private static int ParseNumber(string text)
    {
        // Without AllowLeadingSign, input such as "-3", as well as overflowing or non-numeric
        // text, fails and becomes 0.
        if (!int.TryParse(text, NumberStyles.AllowLeadingWhite | NumberStyles.AllowTrailingWhite, CultureInfo.CurrentCulture, out int result))
        {
            return 0;
        }

        return result;
    }

    private bool TryApplyVersionText(string text)
    {
        // Text must first match the validation pattern from Strings before the Version constructor
        // is tried.
        if (!Regex.IsMatch(text, Strings.UpdateSettingsControl_InputValidationRegex))
        {
            return false;
        }

        Version version;
        try
        {
            // The constructor throws ArgumentException for fewer than two parts or a negative
            // part, FormatException for non-numeric parts, and OverflowException for parts too
            // large for int. Each of these is caught below and returns false.
            version = new Version(text);
        }
        catch (ArgumentException)
        {
            return false;
        }
        catch (FormatException)
        {
            return false;
        }
        catch (OverflowException)
        {
            return false;
        }

        major = version.Major;
        minor = version.Minor;
        build = version.Build;
        revision = version.Revision;

        UpdateAllTextBoxes();

        return true;
    }

    private void UpdateAllTextBoxes()
    {
        UpdateMajorTextBox();
        UpdateMinorTextBox();
        UpdateBuildTextBox();
        UpdateRevisionTextBox();
    }

    private void UpdateMajorTextBox()
    {
        majorTextBox.Text = major.ToString(CultureInfo.CurrentCulture);
    }

    private void UpdateMinorTextBox()
    {
        minorTextBox.Text = minor.ToString(CultureInfo.CurrentCulture);
    }

    private void UpdateBuildTextBox()
    {
        // An absent build is shown as an empty box rather than "-1".
        if (build != -1)
        {
            buildTextBox.Text = build.ToString(CultureInfo.CurrentCulture);
        }
        else
        {
            buildTextBox.Text = string.Empty;
        }
    }

    private void UpdateRevisionTextBox()
    {
        if (revision != -1)
        {
            revisionTextBox.Text = revision.ToString(CultureInfo.CurrentCulture);
        }
        else
        {
            revisionTextBox.Text = string.Empty;
        }
    }

    protected override void Dispose(bool disposing)
    {
        if (disposing)
        {
            if (components != null)
            {
                components.Dispose();
            }
        }

        base.Dispose(disposing);
    }

    private void InitializeComponent()
    {
        System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(VersionInputControl));
        majorTextBox = new TextBox();
        label1 = new Label();
        label2 = new Label();
        label3 = new Label();
        label4 = new Label();
        minorTextBox = new TextBox();
        buildTextBox = new TextBox();
        revisionTextBox = new TextBox();
        SuspendLayout();
        //
        // majorTextBox
        //
        resources.ApplyResources(majorTextBox, nameof(majorTextBox));
        majorTextBox.Name = nameof(majorTextBox);
        majorTextBox.Leave += MajorTextBox_Leave;
        majorTextBox.TextChanged += MajorTextBox_TextChanged;
        majorTextBox.KeyDown += TextBox_KeyDown;
        //
        // label1
        //
        resources.ApplyResources(label1, nameof(label1));
        label1.Name = nameof(label1);
        //
        // label2
        //
        resources.ApplyResources(label2, nameof(label2));
        label2.Name = nameof(label2);
        //
        // label3
        //
        resources.ApplyResources(label3, nameof(label3));
        label3.Name = nameof(label3);
        //
        // label4
        //
        resources.ApplyResources(label4, nameof(label4));
        label4.Name = nameof(label4);
        //
        // minorTextBox
        //
        resources.ApplyResources(minorTextBox, nameof(minorTextBox));
        minorTextBox.Name = nameof(minorTextBox);
        minorTextBox.Leave += MinorTextBox_Leave;
        minorTextBox.TextChanged += MinorTextBox_TextChanged;
        minorTextBox.KeyDown += TextBox_KeyDown;
        //
        // buildTextBox
        //
        resources.ApplyResources(buildTextBox, nameof(buildTextBox));
        buildTextBox.Name = nameof(buildTextBox);
        buildTextBox.Leave += BuildTextBox_Leave;
        buildTextBox.TextChanged += BuildTextBox_TextChanged;
        buildTextBox.KeyDown += TextBox_KeyDown;
        //
        // revisionTextBox
        //
        resources.ApplyResources(revisionTextBox, nameof(revisionTextBox));
        revisionTextBox.Name = nameof(revisionTextBox);
        revisionTextBox.Leave += RevisionTextBox_Leave;
        revisionTextBox.TextChanged += RevisionTextBox_TextChanged;
        //
        // VersionInputControl
        //
        resources.ApplyResources(this, nameof(VersionInputControl));
        AutoScaleMode = AutoScaleMode.Font;
        Controls.Add(revisionTextBox);
        Controls.Add(buildTextBox);
        Controls.Add(minorTextBox);
        Controls.Add(label4);
        Controls.Add(label3);
        Controls.Add(label2);
        Controls.Add(label1);
        Controls.Add(majorTextBox);
        Name = nameof(VersionInputControl);
        ResumeLayout(false);
        PerformLayout();
    }
}
