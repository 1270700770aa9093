using System;
using Quaratia.Ubiquity.DocumentModel.Objects;
using Quaratia.Ubiquity.Drawing;

namespace Quaratia.Ubiquity.DocumentModel.DiagramEditor
{
	/// <summary>
	/// Settings for one render pass. The shorter constructors set both masking flags to true.
	/// ReferenceMode and TemplateMode start false and can be changed after construction.
	/// </summary>
	public class DiagramRenderingContext
	{
		private object _Context;
		private DiagramRenderType _Type;
		private bool _MaskFixedObjects, _MaskReferenceObjects;
		private bool _ReferenceMode = false;
		private bool _TemplateMode = false;

		public DiagramRenderingContext(object context, DiagramRenderType type) : this(context, type, true)
		{
		}

		/// <summary>
		/// Reference objects are masked here too; use the four-argument constructor with maskRef
		/// false to leave them unmasked.
		/// </summary>
		public DiagramRenderingContext(object context, DiagramRenderType type, bool mask)
			: this(context, type, mask, true)
		{
		}

		/// <summary>
		/// Create a DiagramRenderingContext.
		/// </summary>
		/// <param name="context">The object (graphics context, writing context, etc.) to render to</param>
		/// <param name="type">The type of rendering operation. Further determines the data
		/// type of 'context'.</param>
		/// <param name="mask">Mask un-modifiable objects and annotations? For example, reference objects
		/// can not be modified if you're viewing the reference page, so they should be masked.</param>
		public DiagramRenderingContext(object context, DiagramRenderType type, bool mask, bool maskRef)
		{
			_Context = context;
			_Type = type;
			_MaskFixedObjects = mask;
			_MaskReferenceObjects = maskRef;
		}

		public object Context
		{
			get { return _Context; }
		}

		public DiagramRenderType Type
		{
			get { return _Type; }
		}

		public bool MaskFixedObjects
		{
			get { return _MaskFixedObjects; }
		}

		public bool MaskReferenceObjects
		{
			get { return _MaskReferenceObjects; }
		}

		public bool ReferenceMode
		{
			get { return _ReferenceMode; }
			set { _ReferenceMode = value; }
		}

		public bool TemplateMode
		{
			get { return _TemplateMode; }
			set { _TemplateMode = value; }
		}
	}
}
