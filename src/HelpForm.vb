' Builds the static help document shown by this form. The constructor fills a RichTextBox named
' rtbHelp with formatted text, then moves the caret back to the start. FillHelpText sets the order
' of the document as one long run of calls to three append helpers, one per paragraph style: bold
' headings, regular body paragraphs, and indented bullets with a bold label. Each helper writes
' only at the end of the box. It first places a zero-length selection there and then sets the font
' and colour, so that style applies to the text added next. As a result, the text appears exactly
' in call order and nothing is ever inserted in the middle of the document.
Option Explicit On
Option Strict On

Public Class HelpForm

    ''' <summary>
    ''' Creates the form and writes the help text into it once, so the content is already complete
    ''' before the form is first shown.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        FillHelpText(rtbHelp)
        ' Every append leaves the caret after the newest text, at the very end of the box. Setting
        ' the start to zero with an empty selection puts the caret before the first character
        ' instead, with nothing highlighted.
        rtbHelp.SelectionStart = 0
        rtbHelp.SelectionLength = 0
    End Sub

    ''' <summary>
    ''' Writes the whole help document into rtb section by section, in the order the calls appear
    ''' below. The content is only ever appended, so calling this on a box that already holds text
    ''' would add a second copy after it. The constructor calls it exactly once, on a freshly
    ''' created box.
    ''' </summary>
    Private Sub FillHelpText(ByVal rtb As RichTextBox)
        ' AppendHeading writes a newline before its text, so the first line of the box is empty
        ' and the title starts on the second line.
        AppendHeading(rtb, "Wave Dude 2D - Help")

        ' Each heading's leading newline follows the trailing newline of the paragraph before it,
        ' which leaves one empty line between sections. For example, a body paragraph ending in
        ' abc followed by the heading Disclaimer gives abc, then an empty line, then Disclaimer on
        ' its own line.
        AppendHeading(rtb, "Disclaimer")
        AppendBody(rtb, "The current software comes with no warranty or support and is used at your own risk. It is free software, released under the GNU General Public License, version 3 or later: you may use, modify and redistribute it under the terms of that license (see the LICENSE file that comes with the source code). Bugs or suggestions for future improvements can be send to the email address in the 'Info > About' screen")

        AppendHeading(rtb, "Getting started: the project root")
        AppendBody(rtb, "Every project, its settings, scene, sources, probes and exported files, lives in its own subfolder under one chosen 'project root' folder. Set it with File > Choose project root, or the 'Browse root' button on the Settings tab; the current root is shown above the tabs.")
        AppendBody(rtb, "The 'Projects in current root' list (Settings tab) shows every project found there: New project, Load, Rename, Delete and Save as all act on the selected one. File > New / Open / Save and 'Save changes to project' act on whichever project is currently open. Nothing is written to disk until you save your project.Projects can be shared between users by sharing the project folder and copy it to their root folder ")
        AppendBody(rtb, "Load, Rename, Delete and Save as all act on the selected one. File > New / Open / Save and 'Save changes to project' act on whichever project is currently open. Nothing is written to disk until you save.")

        AppendHeading(rtb, "Settings tab")
        AppendBody(rtb, "The main control panel: engine and rendering settings, the medium/scene, and starting a run.")
        ' Bullets render as an indented dash, then the label in bold followed by a colon, then the
        ' explanation in the regular style, all on one logical line that wraps as needed.
        AppendBullet(rtb, "Use GPU (generally faster)", "switches the simulation engine between CPU and GPU (OpenCL). Faster for larger grids or step counts, but needs a working OpenCL GPU; the CPU engine is the safe fallback.")
        AppendBullet(rtb, "Use 4th order Laplacian + sub-sampling", "switches the numerical scheme used to step the wave equation each frame. It runs somewhat slower but strongly reduces numerical dispersion (see 'Propagation speed c' below) - and changes what c should be set to.")
        AppendBullet(rtb, "Simulation steps / Visualize every", "how many steps a run performs, and how often (in steps) the live preview and probes are refreshed while it runs. A larger 'visualize every' makes a run finish faster at the cost of a choppier preview.")
        AppendBullet(rtb, "Clip steps/s to max", "when checked, caps how many simulation steps per second a run advances through while it is being previewed live, so a fast run - especially on the GPU engine - does not fly past the eye faster than is watchable. Off by default. It only ever slows a run down, never speeds one up, and has no effect on a run with both previews switched off (a pure video export runs at full speed).")
        AppendBullet(rtb, "Intensity decay factor", "how quickly the accumulated Intensity view forgets past field energy, i.e. how 'persistent' the intensity build-up looks.")
        AppendBullet(rtb, "Field/Intensity color scheme, scale and offset", "which color table renders each view (see the Colors tab), and how the raw field/intensity values are stretched (scale) and shifted (offset) into that table's brightness range before coloring. The same scale controls also appear, linked, on the Preview tab.")
        AppendBullet(rtb, "Preview video of / Export video of (Field/Intensity)", "which of the two views is shown live while running, and which is written to a video file when the run finishes - independent choices.")
        AppendBullet(rtb, "Video quality (%)", "the compression quality used when writing exported video files.")
        AppendBullet(rtb, "Refractive index / Damping edge (Scene properties)", "the refractive index shapes the medium the wave travels through (a higher index locally slows the wave - it is what actually sets the per-pixel propagation speed the simulation uses, not c; see below). Damping edge adds an absorbing border so waves leave the grid instead of reflecting off its edges.")
        AppendBullet(rtb, "User defined (X/Y) scene vs. Scene image", "whether the medium's layout comes from a simple, hand-set shape or from an imported image (its brightness mapped to refractive index).")
        AppendBullet(rtb, "Use object sources / Use image sources, Edit source list", "whether wave sources are the ones built on the Sources tab, or amplitude taken from an image; 'Edit source list' jumps to the Sources tab.")
        AppendBody(rtb, "Found at the bottom of everly screen: Quick navigate (jump to Preview/Probes/Sources/Settings), Simulation control (Start Simulation / Pause-Resume), and Share with source/probe (send the current scene, field or intensity picture into the Sources or Probes tools as a background image).")

        AppendHeading(rtb, "About Scene Images")
        AppendBody(rtb, "Currently, scene images can only be created externally in a program like for example Photoshop. Save the images in a lossless format like .png . To add objects to a scene that the waves can interact with, you can use the red and green channels in the image color palette.")
        AppendBullet(rtb, "Red channel (Refractive index)", "can effectively use values ranging from 100 to 255, which represent refractive index values ranging from 1.00 to 2.55. Values lower than 100 will be set to 100 as a minimum. The red channel can be used to refract or reflect waves and create for example lenses. A red value of exactly 0 is a special case: a dedicated, very high refractive index (1000) that makes any pixel with R=0 act as a near perfect mirror, reflecting virtually all of an incoming wave energy instead of refracting it.")
        AppendBullet(rtb, "Blue channel (Damping)", "reserved for damping - use values between 0 and 255, where zero means no damping and 255 heavy damping. It can be used to create regions that absorb waves like for example borders.")
        AppendBullet(rtb, "Green channel (Sources)", "reserved for creating wave sources, where the values 1-255 represent the frequency of the waves emitted by a pixel. If you use in-scene sources, do not use anti-aliasing to create them since this can cause the pixels next to a source to also contain a (lower) value in the green channel. When you want to use in-image sources, you must have 'use image sources' checked in the setup tab.")

        AppendHeading(rtb, "Sources tab")
        AppendBody(rtb, "Defines every object-type wave source placed in the scene; what Is set here directly drives what the simulation emits. When using  ")
        AppendBullet(rtb, "Main type: Single vs. composite", "a single source is one emitter; a composite source is a whole array of them, laid out with a chosen spacing and array size - useful for e.g. simulating an extended or phased source.")
        AppendBullet(rtb, "Mode: Continuous vs. Pulsed, Frequency, Amplitude, Phase", "a continuous source oscillates forever at the set frequency (on the same 1-255 scale as the green channel, but a source on the Sources tab may use up to two decimals, e.g. 100.25, for finer control - a source drawn in the scene image is limited to whole numbers); a pulsed one also uses the pulse shape/width to taper on and off. Frequency (via the estimated wavelength label) is one of the two things that determine the right value for c - see below.")
        AppendBullet(rtb, "Composite array: Spacing, Array size, Randomize (Phase/Position/Frequency/Off state)", "how densely and how far the individual emitters in a composite source are spread, and how much each one's properties should vary at random rather than being identical.")
        AppendBullet(rtb, "Place current source / Pick / Copy / Delete / Save source data", "positions a source in the scene, duplicates or removes it, and can save its data separately; 'Detach after' stops further edits in this panel from affecting an already-placed source.")

        AppendHeading(rtb, "Probes tab")
        AppendBody(rtb, "Two independent probes (Probe 1, Probe 2), each measuring the field or intensity over the course of a run and graphing it.")
        AppendBullet(rtb, "Place on: Field / Intensity, Measurement / Probe type", "which picture the probe samples, and what it reports from it (e.g. a value at a point, or an integrated quantity over a box).")
        AppendBullet(rtb, "Position A / Position B, Box size, Pick", "where the probe samples - a single point, or a box defined by two corners - set either numerically or by picking on the preview.")
        AppendBullet(rtb, "Full scale vs. Running scale, Auto scale X / Y", "whether the probe's graph shows the whole run at once or only a recent 'running' window, and whether its axes rescale automatically as new data comes in.")
        AppendBullet(rtb, "Start recording at step #", "delays when the probe starts collecting data, useful for skipping an initial transient before the wave pattern settles.")

        AppendHeading(rtb, "Preview tab")
        AppendBody(rtb, "Shows the live Field and Intensity pictures while a simulation runs, and is where finished pictures/video are exported.")
        AppendBullet(rtb, "Field/intensity scale factor", "the same brightness scale as on the Settings tab - the two are linked, so changing one updates the other.")
        AppendBullet(rtb, "Display overlay, overlay brightness", "blends a 'glowing edges' outline (derived from the scene image) on top of either preview, purely as a visual aid to see the scene layout under the field/intensity. This overlay is also baked into an exported frame or video when it is switched on, not just shown live.")
        AppendBullet(rtb, "Export video of (Field/Intensity), Export frame as image", "start a video export for the checked view(s) once a run starts, or immediately save the current picture as a PNG. Exported file names end in a plain running number (e.g. _0001) - one higher than the highest such number already in that output folder - rather than a date/time stamp.")
        AppendBullet(rtb, "Open image/video folder, View video in media player", "quick access to what has already been exported for this project.")

        AppendHeading(rtb, "Manage output tab")
        AppendBody(rtb, "An overview of everything a project has produced: scenes, exported images and exported videos, each with its creation date. From here files can be renamed, deleted, previewed, opened in their folder, viewed in the media player, copied to the clipboard, or shared back into the Sources/Probes tabs as a background image; external scene files can also be loaded in.")

        AppendHeading(rtb, "Colors tab")
        AppendBody(rtb, "Manages the color schemes used to render the Field and Intensity pictures everywhere else in the program.")
        AppendBullet(rtb, "Scheme list", "every scheme found in the scheme folder, sortable by clicking the Scheme or Type column header; Type marks whether a scheme is meant for the Field or the Intensity view (the Settings/Preview tabs' color-scheme pickers use this).")
        AppendBullet(rtb, "Color Scheme Editor: Color 1..9, color picker", "builds a 9-stop scheme by picking a color for each stop; Save, Save As, Rename and Delete act on the scheme currently being edited.")
        AppendBullet(rtb, "Scheme folder, Choose...", "where schemes are read from and saved to; changing it reloads the list.")

        ' The worked numbers in these paragraphs are display text only; nothing in this form
        ' computes c, frequencies or wavelengths.
        AppendHeading(rtb, "Propagation speed (c): the Laplacian order and source frequency")
        AppendBody(rtb, "c (File > Set c-value, in pixels per simulation step) is only a display/estimate value: it is used solely to compute the estimated wavelength shown next to a source's frequency on the Sources tab (lambda = c / frequency). The wave speed the simulation actually uses at each point comes from the scene's refractive index instead, and can vary from point to point - c does not change how the run itself behaves, only what that wavelength readout says.")
        AppendBody(rtb, "Getting that readout right, however, depends on both the Laplacian order and the source's frequency, because of numerical dispersion - the standard (3rd order) Laplacian makes longer wavelengths propagate faster through the grid than shorter ones, purely as a numerical artifact of the scheme, not a real physical effect.")
        AppendBullet(rtb, "4th order Laplacian + sub-sampling (on)", "greatly reduces this dispersion. With it on, set c to 1.00 - the estimate then stays accurate across frequencies.")
        AppendBullet(rtb, "Standard 3rd order Laplacian (4th order off)", "dispersion is significant, so the correct c depends strongly on frequency: lower frequencies need a higher c, higher frequencies need a lower c. For example, at a source frequency where the true wavelength is 15 pixels, c must be set to about 0.56 (not 1.00) for the readout to show that; leaving c at 1.00 there would read out roughly 9 pixels instead.")
        AppendBody(rtb, "In short: when 4th order is off, re-check (or reduce) c whenever the source frequency changes noticeably. The '(Info)' label next to the 4th order checkbox on the Settings tab repeats this explanation in the program itself.")

        AppendHeading(rtb, "Menu")
        ' The ControlChars.NewLine inside the string splits this single paragraph into two lines
        ' that share the same regular style.
        AppendBody(rtb, "File: New, Open, Choose project root, Set c-value, Save, Exit." & ControlChars.NewLine & "Info: this Help page, and About.")

        ' This extra trailing newline comes on top of the one AppendBody adds, so the document
        ' ends with an empty last line after the closing text.
        AppendBody(rtb, "Enjoy! Lannoren " & ControlChars.NewLine)
    End Sub

    ''' <summary>
    ''' Appends one heading line in bold, using the control's own font family and size.
    ''' </summary>
    Private Sub AppendHeading(ByVal rtb As RichTextBox, ByVal text As String)
        ' Collapsing the selection to the end makes the following SelectionFont and SelectionColor
        ' set the style of the insertion point. They then apply to the text AppendText adds, not
        ' to any text already present.
        rtb.SelectionStart = rtb.TextLength
        rtb.SelectionLength = 0
        ' A new Font built from rtb.Font keeps the control's family and size and changes only the
        ' style. Changing the control's font in the designer therefore restyles all three
        ' paragraph kinds together.
        rtb.SelectionFont = New Font(rtb.Font, FontStyle.Bold)
        ' Headings use a very dark gray given by its RGB components (20, 20, 20), while body and
        ' bullet text is set to plain black.
        rtb.SelectionColor = Color.FromArgb(20, 20, 20)
        ' A newline before and after the text puts the heading on its own line, with an empty line
        ' separating it from the paragraph before it.
        rtb.AppendText(ControlChars.NewLine & text & ControlChars.NewLine)
    End Sub

    ''' <summary>
    ''' Appends one paragraph in the regular style and black, ending with a newline so that the next
    ''' append starts on a fresh line.
    ''' </summary>
    Private Sub AppendBody(ByVal rtb As RichTextBox, ByVal text As String)
        rtb.SelectionStart = rtb.TextLength
        rtb.SelectionLength = 0
        ' The font and colour are set explicitly every time so that the bold style and dark gray
        ' of a preceding heading do not carry over into the body text.
        rtb.SelectionFont = New Font(rtb.Font, FontStyle.Regular)
        rtb.SelectionColor = Color.Black
        rtb.AppendText(text & ControlChars.NewLine)
    End Sub

    ''' <summary>
    ''' Appends one bullet line in three styled runs: a regular indent and dash, a bold label, then
    ''' a regular explanation. Each run repositions the selection before it is styled.
    ''' </summary>
    Private Sub AppendBullet(ByVal rtb As RichTextBox, ByVal label As String, ByVal explanation As String)
        rtb.SelectionStart = rtb.TextLength
        rtb.SelectionLength = 0
        rtb.SelectionFont = New Font(rtb.Font, FontStyle.Regular)
        rtb.SelectionColor = Color.Black
        ' The indent is three spaces plus a dash, written in the regular black style set just
        ' above.
        rtb.AppendText("   - ")

        ' The selection is reset to the end before each run, so the style change targets the
        ' insertion point. Only the font changes here, so the label keeps the black colour set for
        ' the first run.
        rtb.SelectionStart = rtb.TextLength
        rtb.SelectionLength = 0
        rtb.SelectionFont = New Font(rtb.Font, FontStyle.Bold)
        ' The colon and the space after it belong to the bold run; for example, the label Mode
        ' produces a bold "Mode: ".
        rtb.AppendText(label & ": ")

        rtb.SelectionStart = rtb.TextLength
        rtb.SelectionLength = 0
        ' Switching back to the regular style is needed here; otherwise the explanation would
        ' continue in bold directly after the label.
        rtb.SelectionFont = New Font(rtb.Font, FontStyle.Regular)
        ' For label Mode and explanation x, the finished line reads "   - Mode: x", with only
        ' "Mode: " in bold, and ends with a newline.
        rtb.AppendText(explanation & ControlChars.NewLine)
    End Sub

    ''' <summary>
    ''' Handles the form's Load event but does nothing; all content has already been written by the
    ''' constructor before the form loads.
    ''' </summary>
    Private Sub HelpForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub
End Class
