' Describes a wizard's current step for serialization. The model takes the owning wizard's ID and
' copies the wizard's code, name and step index along with the step's title, type and description.
Imports TelreLor.WebAccess.API

Namespace Models

    <Serializable> _
    Public Class WizardModel
        Inherits BaseObjectModel

        Public Code As String
        Public Name As String
        Public CurrentStepIndex As Integer
        Public CurrentStepTitle As String
        Public CurrentStepType As WizardStep.WizardStepType
        Public CurrentStepDescription As String

        ''' <summary>
        ''' The step must have an owner wizard, which supplies the ID and the wizard-level fields.
        ''' </summary>
        Public Sub New(ByVal WizardStep As WizardStep)
            MyBase.New(WizardStep.OwnerWizardObject.ID, ObjectType.Wizard)
            With WizardStep
                Code = .OwnerWizardObject.Code
                Name = .OwnerWizardObject.Name
                CurrentStepIndex = .OwnerWizardObject.CurrentStepIndex
                CurrentStepTitle = .Title
                CurrentStepType = .StepType
                CurrentStepDescription = .Description
            End With
        End Sub
    End Class
End Namespace
