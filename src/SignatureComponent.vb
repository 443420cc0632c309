Imports CentralHandlerLibrary

''' <summary>
''' This class contains properties and methods for starting a signing session.
''' </summary>
''' <remarks>
''' Interface that all implmentors of the SignatureComponent.dll 
''' component must implement!
''' </remarks>
Public Interface SignatureComponent 'dll interface

#Region "Events"
    ''' <summary>
    ''' Fired when the signature stage is completed.
    ''' </summary>
    Delegate Sub SignatureCompletedEventHandler(imgSignature As System.Drawing.Image)
    ''' <summary>
    ''' Raised with the captured image as its argument, so a handler can use it without reading the
    ''' Signature property. StopSign ends the session without raising this event.
    ''' </summary>
    Event SignatureCompleted As SignatureCompletedEventHandler

    ''' <summary>
    ''' Fired when the signature is cleared.
    ''' </summary>
    Delegate Sub SignatureClearedEventHandler(imgSignature As System.Drawing.Image)
    ''' <summary>
    ''' Has its own delegate type although its parameter list matches
    ''' SignatureCompletedEventHandler. One handler method can serve both events, but a delegate
    ''' instance of one type cannot be assigned to the other.
    ''' </summary>
    Event SignatureCleared As SignatureClearedEventHandler

#End Region

#Region "Properties"
    ''' <summary>
    ''' Gets the captured signature image.
    ''' </summary>
    ReadOnly Property Signature As System.Drawing.Image

    ''' <summary>
    ''' Gets or sets the screen background image to show in the 
    ''' signature window.
    ''' </summary>
    ''' <value>Bitmap</value>
    ''' <remarks>
    ''' This property allows the calling application to set the signature 
    ''' screen to show the image specified.
    ''' </remarks>
    Property SignatureScreenBackground As System.Drawing.Image

    ''' <summary>
    ''' If connection is required indicate boolean type.
    ''' </summary>
    ''' <value>Boolean</value>
    Property IsConnected As Boolean

    ''' <summary>
    ''' Connect to CentralHandler and register all forms.
    ''' </summary>
    WriteOnly Property CentralHandler As Handler
#End Region

#Region "Methods"

    ''' <summary>
    ''' Stop signature session
    ''' </summary>
    ''' <remarks>
    ''' This method allows the calling application to stop the signature 
    ''' process and results in SignatureCompleted NOT being raised. 
    ''' </remarks>
    Sub StopSign()

    ''' <summary>
    ''' Starts the collection of a signature.
    ''' </summary>
    ''' <returns>
    ''' Boolean
    ''' </returns>
    ''' <remarks>
    ''' This is a blocking function and will not return until the collection has 
    ''' completed (SignatureCompleted / SignatureCanceled event is fired). 
    ''' The imgSignature object buffer is not completed until this method completes. 
    ''' </remarks>
    Function StartSign() As Boolean

    ''' <summary>
    ''' Processes the OK button
    ''' </summary>
    Sub OK_Button_Clicked()
#End Region
End Interface
